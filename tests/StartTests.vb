''' <summary>
''' Job 1: the add-on starts under the client stand-in, creates its database objects once, adds its menu, and
''' ends with the client.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' Menu uids the start must add; the parent VALRABEX_AvaTaxMenu is added to this list where it
    ''' is checked.
    ''' </summary>
    Private ReadOnly Menus As String() = {"VALRABEX_AvaTaxMnConn", "VALRABEX_AvaTaxMnSett", "VALRABEX_AvaTaxMnBpBV", "VALRABEX_AvaTaxDGW",
        "VALRABEX_AvaTaxRCP", "VALRABEX_EcmCust", "VALRABEX_EcmCert", "VALRABEX_EcmViewData", "VALRABEX_ECMRequests"}

    <Fact>
    Public Sub StartCreatesObjectsOnceAndAddsMenu()
        Dim db = FreshDatabase("avatax_start")
        Dim rc As Integer
        ' Sends "menus" twice, so each uid is expected exactly twice. CountOf matches the uid plus
        ' a trailing space, so one uid is not counted inside a longer one.
        Dim out = RunAddon(db, "menus" & vbLf & "language" & vbLf & "menus" & vbLf, rc)
        Assert.Equal(0, rc)
        Assert.Contains("AvaTax add-on successfully started", out)
        For Each m In Menus.Concat({"VALRABEX_AvaTaxMenu"})
            Assert.Equal(2, CountOf(out, m & " "))
        Next

        Dim counts = Function() String.Join(",", Scalar(db, "select count(*) from ""OUTB"" where ""TableName"" like 'VALRABEX%'"),
            Scalar(db, "select count(*) from ""CUFD"""), Scalar(db, "select count(*) from ""OUDO"""),
            Scalar(db, "select count(*) from ""@VALRABEX_ATX_SETT"" where ""Code"" = '1'"),
            Scalar(db, "select count(*) from ""@VALRABEX_ATX_SLSETT"" where ""Code"" = '1'"),
            Scalar(db, "select count(*) from ""OUPT"""))
        Dim first = counts()
        Assert.StartsWith("11,", first)
        ' The first start creates 11 VALRABEX tables, 4 UDOs, one settings row in each settings
        ' table and at least one OUPT row.
        Assert.Matches(",4,1,1,[1-9]", first)

        ' A second start on the same database must leave every count the same, which shows nothing
        ' was created twice.
        out = RunAddon(db, "", rc)
        Assert.Equal(0, rc)
        Assert.Contains("AvaTax add-on successfully started", out)
        Assert.DoesNotContain("[status:error]", out)
        Assert.Equal(first, counts())

        ' An unsupported localization ends the start after its message.
        Scalar(db, "update ""OADM"" set ""LawsSet"" = 'US_ARGN'")
        out = RunAddon(db, "", rc)
        Assert.Contains("localization US_ARGN is not supported", out)
        Assert.DoesNotContain("AvaTax add-on successfully started", out)
    End Sub

    Private Shared Function CountOf(text As String, part As String) As Integer
        ' Counts non-overlapping matches from the length removed. For example, in "ab ab " with
        ' part "ab ", (6 - 0) \ 3 = 2.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function
End Class
