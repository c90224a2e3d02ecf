Imports Avalara.AvaTax.RestClient

''' <summary>
''' The reconcile screen (menu VALRABEX_AvaTaxRCP): loads the ERP's documents, gets their transactions from the service,
''' posts the missing ones, adjusts those that differ and commits them. Documents are made through the add-on (the
''' document-tax job records them Saved); ship-to Seattle WA 98101: 6.5 % state + 3.75 % city.
''' </summary>
Public Class ReconcileTests
    Private Const FormUid = "VALRABEX_ATX_RCP"

    ''' <summary>Starts the add-on with a service login, customer C1 (ship-to SEA), item A1, the tax freight and posting
    ''' uncommitted; makes one document of the form type per amount (each 1 line of A1); returns the database.</summary>
    Private Shared Function Start(dbName As String, formType As String, more As String, ParamArray amounts() As Integer) As String
        Dim db = StartAddon(dbName)
        Scalar(db, "INSERT INTO ""OEXD"" (""ExpnsCode"", ""ExpnsName"") VALUES (2, 'AvaTax');" &
            "INSERT INTO ""OITB"" (""ItmsGrpCod"", ""ItmsGrpNam"", ""U_VALRABEX_TAXCODE"") VALUES (100, 'Goods', 'P0000000');" &
            "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"", ""ItmsGrpCod"") VALUES ('A1', 'Widget', 100);" &
            "INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""ShipToDef"") VALUES ('C1', 'Customer One', 'SEA');" &
            "INSERT INTO ""CRD1"" (""CardCode"", ""Address"", ""AdresType"", ""Street"", ""City"", ""ZipCode"", ""State"", ""Country"") VALUES ('C1', 'SEA', 'S', '1 Pike St', 'Seattle', '98101', 'WA', 'US');" &
            "UPDATE ""@VALRABEX_ATX_SETT"" SET ""U_Account"" = '1001', ""U_License"" = 'KEY-1001', ""U_byoption"" = 'A', ""U_Environment"" = 'S', ""U_comcode"" = 'MAIN', " &
            """U_taxMode"" = 'Freight', ""U_freight"" = '2', ""U_postas"" = 'U', ""U_autCal5"" = 'Y', ""U_autCal6"" = 'Y'" & more & " WHERE ""Code"" = '1'")
        Valrabex.AvataxLogic.AvataxSettings.Load()
        Valrabex.AvataxLogic.Globals.LastFormDataEventObjectKey = Nothing
        For Each amount In amounts
            Run("open " & formType)
            Run("set " & formType & " 4 C1")
            Run("cell " & formType & " 38 1 1 A1")
            Run("cell " & formType & " 38 14 1 " & amount)
            Run("press " & formType & " 1")
            Run("close " & formType)
        Next
        Return db
    End Function

    ''' <summary>Changes the service's stored transaction (as if the service held something else).</summary>
    Private Shared Sub StoreChange(change As Action(Of TaxServiceStore))
        Dim store = TaxServiceStore.Load()
        change(store)
        store.Save()
    End Sub

    Private Shared Function Transaction(code As String, Optional type As DocumentType = DocumentType.SalesInvoice) As TransactionModel
        Return TaxServiceStore.Load().transactions.FirstOrDefault(Function(t) t.code = code AndAlso t.type = type)
    End Function

    ''' <summary>Opens the screen, loads the documents (without the tax-code and state filters) and gets the tax of all.</summary>
    Private Shared Function LoadAndGetTax() As String
        Run("menu VALRABEX_AvaTaxRCP")
        Run("check " & FormUid & " withAvataxCode")
        Run("check " & FormUid & " withAvataxState")
        Return GetTaxAll()
    End Function

    Private Shared Function GetTaxAll() As String
        Run("press " & FormUid & " btnLoadSap")
        Run("press " & FormUid & " btnChkAll")
        Run("press " & FormUid & " btnGetTax")
        Run("wait")
        Return Run("show " & FormUid)
    End Function

    Private Shared Function Confirm(button As String) As String
        Run("answer 1")
        Dim pressed = Run("press " & FormUid & " " & button)
        Run("wait")
        Return pressed & Run("show " & FormUid)
    End Function

    ''' <summary>The job: three invoices, one as recorded, one not in the service, one with another tax there. Get tax
    ''' tells them apart; posting the not-found one records it; posting the mismatched one is refused until Force reposting
    ''' is ticked, then adjusts it to match; commit commits all three.</summary>
    <Fact>
    Public Sub FindsPostsAdjustsAndCommits()
        Start("avatax_rcp_job", "133", "", 100, 200, 300)
        StoreChange(Sub(s)
                        s.transactions.RemoveAll(Function(t) t.code = "2")
                        s.transactions.First(Function(t) t.code = "3").totalTax = 1D
                    End Sub)

        Dim shown = LoadAndGetTax()
        Assert.Contains("0 | Y | Yes | Saved | Y | Y | Unpaid |  | SalesInvoice | 1 | 1 |", shown)
        Assert.Contains("1 | Y | Not found |  |  |  | Unpaid |  | SalesInvoice | 2 | 2 |", shown)
        Assert.Contains("2 | Y | Yes | Saved |  |  | Unpaid |  | SalesInvoice | 3 | 3 |", shown)

        Run("press " & FormUid & " btnChkNF")
        Assert.Contains("1 | Y | Not found |  |  |  | Unpaid | Document posted as 2 (Saved), tax 20.50. |", Confirm("btnPost"))
        Assert.Equal(20.5D, Transaction("2").totalTax)

        Run("press " & FormUid & " btnCleAll")
        Run("cell " & FormUid & " grid Sel 2 Y")
        Assert.Contains("2 | Y | Yes | Saved |  |  | Unpaid | Document exists in avatax, check the Force Reposting checkbox if required. |", Confirm("btnPost"))
        Assert.Equal(1D, Transaction("3").totalTax)
        Run("check " & FormUid & " chkRePost")
        Assert.Contains("2 | Y | Yes | Saved |  |  | Unpaid | Document adjusted.  |", Confirm("btnPost"))
        Assert.Equal(30.75D, Transaction("3").totalTax)

        shown = GetTaxAll()
        For row = 0 To 2
            Assert.Contains(row & " | Y | Yes | Saved | Y | Y | Unpaid |", shown)
        Next
        Assert.Contains("2 | Y | Yes | Saved | Y | Y | Unpaid | Document committed.  |", Confirm("btnCommit"))
        Assert.True({"1", "2", "3"}.All(Function(c) Transaction(c).status = DocumentStatus.Committed))
    End Sub

    ''' <summary>Closing the screen while Get tax runs: the run ends and the add-on goes on (as the client runs it).</summary>
    <Fact>
    Public Sub ClosingDuringGetTaxKeepsTheAddonRunning()
        Dim db = Start("avatax_rcp_closed", "133", "", 100, 200, 300)
        Dim rc As Integer
        Dim out = RunAddon(db, String.Join(vbLf, "menu VALRABEX_AvaTaxRCP", "check " & FormUid & " withAvataxCode", "check " & FormUid & " withAvataxState",
            "press " & FormUid & " btnLoadSap", "press " & FormUid & " btnChkAll", "press " & FormUid & " btnGetTax", "close " & FormUid, "wait", ""), rc)
        Assert.Equal(0, rc)
        Assert.Contains("closed " & FormUid, out)
    End Sub

    ''' <summary>A credit memo (negative in the service, positive on the document) matches as recorded; another tax in
    ''' the service does not.</summary>
    <Fact>
    Public Sub CreditMemoMatches()
        Start("avatax_rcp_credit", "179", "", 40)
        Assert.Contains("0 | Y | Yes | Saved | Y | Y | Unpaid |  | ReturnInvoice |", LoadAndGetTax())
        StoreChange(Sub(s) s.transactions.First().totalTax = -1D)
        Assert.Contains("0 | Y | Yes | Saved |  |  | Unpaid |  | ReturnInvoice |", GetTaxAll())
    End Sub

    ''' <summary>A document the service does not hold: "Not found", its commit refused; posting it records it and, as
    ''' the settings say, writes the tax into the document.</summary>
    <Fact>
    Public Sub NotFoundIsRefusedOnCommitAndPosted()
        Dim db = Start("avatax_rcp_notfound", "133", ", ""U_addUDF"" = 'Y'", 100)
        StoreChange(Sub(s) s.transactions.Clear())
        Scalar(db, "UPDATE ""OINV"" SET ""U_VALRABEX_TAXSATAX"" = 0")

        Assert.Contains("0 | Y | Not found |  |  |  | Unpaid |", LoadAndGetTax())
        Assert.Contains("0 | Y | Not found |  |  |  | Unpaid | Error on document commit: EntityNotFoundError: Transaction '1' (SalesInvoice) not found", Confirm("btnCommit"))
        Assert.Empty(TaxServiceStore.Load().transactions)

        Assert.Contains("Document posted as 1 (Saved), tax 10.25, written to the document.", Confirm("btnPost"))
        Assert.Equal("10.250000", Convert.ToString(Scalar(db, "SELECT ""U_VALRABEX_TAXSATAX"" FROM ""OINV""")))
        Assert.Contains("0 | Y | Yes | Saved | Y |", GetTaxAll())
    End Sub
End Class
