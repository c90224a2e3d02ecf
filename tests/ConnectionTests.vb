''' <summary>
''' The connection screen (menu VALRABEX_AvaTaxMnConn): saving the service login, testing it, loading the
''' service's companies.
''' </summary>
Public Class ConnectionTests
    ''' <summary>
    ''' Every Run command addresses the screen by this form id. The menu command is expected to open
    ''' a form with exactly this id.
    ''' </summary>
    Private Const FormUid = "VALRABEX_ATX_CONN"

    ''' <summary>
    ''' Reads one column of the single settings row whose Code is '1'. The field name is wrapped in
    ''' double quotes as a column name, so it must match the column exactly. Convert.ToString turns
    ''' a null result into an empty string.
    ''' </summary>
    Private Shared Function Setting(db As String, field As String) As String
        Return Convert.ToString(Scalar(db, "select """ & field & """ from ""@VALRABEX_ATX_SETT"" where ""Code"" = '1'"))
    End Function

    ''' <summary>Opens the screen and saves an account login for the sandbox.</summary>
    Private Shared Sub SaveLogin(account As String, key As String)
        Run("menu VALRABEX_AvaTaxMnConn")
        Run("check " & FormUid & " rbAccount")
        Run("set " & FormUid & " txtAcct " & account)
        Run("set " & FormUid & " txtLic " & key)
        Run("check " & FormUid & " opSandbox")
        ' Item 1 is the form's save button. The output must report that settings row 1 was saved,
        ' because the test then reads that row through Setting.
        Assert.Contains("saved VALRABEX_ATX_SETT 1", Run("press " & FormUid & " 1"))
    End Sub

    <Fact>
    Public Sub SavesLoginTestsItAndChoosesCompany()
        Dim db = StartAddon("avatax_conn_job")

        SaveLogin("1001", "KEY-1001")
        ' After SaveLogin("1001", "KEY-1001"), the four columns joined with "|" must read
        ' 1001|KEY-1001|A|S. A comes from the rbAccount option and S from opSandbox.
        Assert.Equal("1001|KEY-1001|A|S", String.Join("|", {"U_Account", "U_License", "U_byoption", "U_Environment"}.Select(Function(f) Setting(db, f))))
        Dim test = Run("press " & FormUid & " btntest")
        Assert.Contains("[status:success] Connection test succeeded: the login was authenticated", test)
        Assert.Contains("[messagebox] Connection test succeeded", test)

        Run("press " & FormUid & " btnLoadCmp")
        ' Loading the service's companies fills cmbCmpCod with MAIN (id 7) and WEST (id 8), and
        ' MAIN is selected by default.
        Assert.Contains("cmbCmpCod    combo_box      = MAIN ""Main company (7)""  [MAIN ""Main company (7)"", WEST ""West branch (8)""]", Run("show " & FormUid))
        Run("press " & FormUid & " 1")
        ' Saving stores both the chosen company's code and its numeric id, so selecting WEST below
        ' must change both columns to WEST and 8.
        Assert.Equal("MAIN|7", Setting(db, "U_comcode") & "|" & Setting(db, "U_comid"))
        Run("select " & FormUid & " cmbCmpCod WEST")
        Run("press " & FormUid & " 1")
        Assert.Equal("WEST|8", Setting(db, "U_comcode") & "|" & Setting(db, "U_comid"))
    End Sub

    <Fact>
    Public Sub RefusesWrongLicenceKey()
        StartAddon("avatax_conn_refused")
        SaveLogin("1001", "WRONG")
        Assert.Contains("[status:error] Connection test failed: the login was not authenticated", Run("press " & FormUid & " btntest"))
        ' With the refused login, loading the companies fails and the combo below stays empty.
        Assert.Contains("[status:error] Loading the companies failed: AuthenticationException", Run("press " & FormUid & " btnLoadCmp"))
        Assert.Contains("cmbCmpCod    combo_box      =   []", Run("show " & FormUid))
    End Sub
End Class
