Imports Avalara.AvaTax.RestClient

''' <summary>
''' Tax on the sales documents: calculated before an add and on Enter, recorded with the service after an invoice's add,
''' the Calculate and Preview buttons, the installments, each tax mode, the refused document and the cancellation's code.
''' Rates of tax-rates.csv: ship-to SEA (Seattle WA 98101) 6.5 % state + 3.75 % city; CHI (Chicago IL 60601) 6.25 % state,
''' 1.75 % county, 1.25 % city, 1 % special. Items A1, A2 taxable (their group's tax code), F1 non-taxable ("NT100").
''' </summary>
Public Class DocumentTaxTests

    ''' <summary>Starts the add-on with a service login, customer C1 (ship-to SEA, also CHI), items, expenses (2 the tax
    ''' freight, 3-6 the jurisdictions' freights) and the tax mode; returns the database.</summary>
    Private Shared Function Start(dbName As String, mode As String, Optional more As String = "") As String
        Dim db = StartAddon(dbName)
        Scalar(db, "INSERT INTO ""OEXD"" (""ExpnsCode"", ""ExpnsName"") VALUES (1, 'Freight'), (2, 'AvaTax'), (3, 'State tax'), (4, 'County tax'), (5, 'City tax'), (6, 'Special tax');" &
            "INSERT INTO ""OITB"" (""ItmsGrpCod"", ""ItmsGrpNam"", ""U_VALRABEX_TAXCODE"") VALUES (100, 'Goods', 'P0000000');" &
            "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"", ""ItmsGrpCod"", ""U_VALRABEX_TAXCODE"") VALUES ('A1', 'Widget', 100, NULL), ('A2', 'Gadget', 100, NULL), ('F1', 'Bread', 100, 'NT100'), ('TAX', 'Sales tax', 100, NULL);" &
            "INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""ShipToDef"") VALUES ('C1', 'Customer One', 'SEA');" &
            "INSERT INTO ""CRD1"" (""CardCode"", ""Address"", ""AdresType"", ""Street"", ""City"", ""ZipCode"", ""State"", ""Country"") VALUES " &
            "('C1', 'SEA', 'S', '1 Pike St', 'Seattle', '98101', 'WA', 'US'), ('C1', 'CHI', 'S', '10 Lake St', 'Chicago', '60601', 'IL', 'US');" &
            "UPDATE ""@VALRABEX_ATX_SETT"" SET ""U_Account"" = '1001', ""U_License"" = 'KEY-1001', ""U_byoption"" = 'A', ""U_Environment"" = 'S', ""U_comcode"" = 'MAIN', " &
            """U_taxMode"" = '" & mode & "', ""U_freight"" = '2', ""U_lineitem"" = 'TAX', ""U_taxsta"" = '3', ""U_taxcou"" = '4', ""U_taxcty"" = '5', ""U_taxspc"" = '6', " &
            """U_autCal1"" = 'Y', ""U_autCal5"" = 'Y'" & more & " WHERE ""Code"" = '1'")
        Valrabex.AvataxLogic.AvataxSettings.Load()
        Valrabex.AvataxLogic.Globals.LastFormDataEventObjectKey = Nothing
        Return db
    End Function

    ''' <summary>A new document of the form type for C1 (ship-to: its default, or the one given) with lines "item:price".</summary>
    Private Shared Sub NewDocument(formType As String, shipTo As String, ParamArray lines() As String)
        Run("open " & formType)
        Run("set " & formType & " 4 C1")
        If shipTo <> "" Then Run("set " & formType & " 40 " & shipTo)
        For i = 0 To lines.Length - 1
            Run("cell " & formType & " 38 1 " & (i + 1) & " " & lines(i).Split(":"c)(0))
            Run("cell " & formType & " 38 14 " & (i + 1) & " " & lines(i).Split(":"c)(1))
        Next
    End Sub

    Private Shared Function Text(db As String, sql As String) As String
        Return Convert.ToString(Scalar(db, sql))
    End Function

    Private Shared Function Transaction(code As String) As TransactionModel
        Return TaxServiceStore.Load().transactions.FirstOrDefault(Function(t) t.code = code)
    End Function

    ''' <summary>Job 1: Enter on a sales order calculates it and puts the tax on the tax freight, the lines' and the
    ''' document's tax fields, before anything is saved; the service stores nothing for an order.</summary>
    <Fact>
    Public Sub EnterOnOrderCalculatesIntoFreight()
        Dim db = Start("avatax_doctax_order", "Freight")
        NewDocument("139", "", "A1:200")
        Assert.Contains("[status:success] AvaTax: tax 20.50 calculated", Run("enter 139 4"))
        Dim shown = Run("show 139")
        Assert.Contains("1 | A1 | Widget | 1 | 200 | 200 |  |  |  | 10.25 | 20.5 | P0000000", shown)
        Assert.Contains("DocTotal     edit           = 220.5", shown)
        Run("press 139 1")
        Assert.Equal("20.500000|20.500000|220.500000|Y", Text(db, "SELECT T1.""LineTotal"" || '|' || T0.""U_VALRABEX_TAXSATAX"" || '|' || T0.""DocTotal"" || '|' || T0.""U_VALRABEX_ATCAL"" FROM ""ORDR"" T0 JOIN ""RDR3"" T1 ON T1.""DocEntry"" = T0.""DocEntry"" AND T1.""ExpnsCode"" = 2"))
        Assert.Empty(TaxServiceStore.Load().transactions)
    End Sub

    ''' <summary>Job 2 (and job 1 on "1"): an A/R invoice with three lines, one not taxable, is calculated on "1", saved
    ''' with the tax freight in its total, and recorded committed under its DocNum with the same tax; one log record
    ''' per calculation, with its lines and jurisdictions.</summary>
    <Fact>
    Public Sub InvoiceAddIsRecordedCommitted()
        Dim db = Start("avatax_doctax_invoice", "Freight")
        NewDocument("133", "", "A1:100", "A2:30", "F1:20")
        Dim added = Run("press 133 1")
        Assert.Contains("[status:success] AvaTax: tax 13.33 recorded as 1 (Committed)", added)
        Assert.Equal("13.330000|163.330000|13.330000", Text(db, "SELECT ""U_VALRABEX_TAXSATAX"" || '|' || ""DocTotal"" || '|' || ""TotalExpns"" FROM ""OINV"" WHERE ""DocNum"" = 1"))
        Assert.Equal("10.250000|3.080000|0.000000", Text(db, "SELECT string_agg(""U_VALRABEX_TAXTAXT""::text, '|' ORDER BY ""LineNum"") FROM ""INV1"""))
        Dim t = Transaction("1")
        Assert.Equal(DocumentStatus.Committed, t.status)
        Assert.Equal(DocumentType.SalesInvoice, t.type)
        Assert.Equal(13.33D, t.totalTax)
        Assert.Equal("Calculate|SalesOrder|13.33;Record|SalesInvoice|13.33", Text(db, "SELECT string_agg(""U_CalcMethod"" || '|' || ""U_DocType"" || '|' || ""U_ResTax"", ';' ORDER BY ""DocEntry"") FROM ""@VALRABEX_ATX_LOG"""))
        Assert.Equal("6|12", Text(db, "SELECT (SELECT COUNT(*) FROM ""@VALRABEX_ATX_LOG1"") || '|' || (SELECT COUNT(*) FROM ""@VALRABEX_ATX_LOG2"")"))
    End Sub

    ''' <summary>Job 3: the document form's load adds the two buttons; Preview shows the tax and changes nothing,
    ''' Calculate sets it.</summary>
    <Fact>
    Public Sub ButtonsPreviewAndCalculate()
        Start("avatax_doctax_buttons", "Freight")
        NewDocument("133", "", "A2:80")
        Dim before = Run("show 133")
        Assert.Contains("btnCalcTax   button         [Calculate Tax]", before)
        Assert.Contains("btnPrevTax   button         [Preview Tax]", before)
        Assert.Contains("[messagebox] AvaTax preview: tax 8.20 on taxable 80.00 (State WA 5.20, City SEATTLE 3.00)", Run("press 133 btnPrevTax"))
        Assert.Equal(before, Run("show 133"))
        Run("press 133 btnCalcTax")
        Assert.Contains("DocTotal     edit           = 88.2", Run("show 133"))
    End Sub

    ''' <summary>Job 4: with the tax on the first of three installments, "1" spreads the invoice's total with its tax.</summary>
    <Fact>
    Public Sub InstallmentsCarryTheTaxFirst()
        Dim db = Start("avatax_doctax_install", "Freight")
        NewDocument("133", "", "A1:100")
        Run("press 133 138")
        Run("check 133 172")
        Run("set 133 173 3")
        Run("press 133 112")
        Assert.Contains("[status:success] AvaTax: installments adjusted", Run("press 133 1"))
        Assert.Equal("43.580000|33.330000|33.340000", Text(db, "SELECT string_agg(""InsTotal""::text, '|' ORDER BY ""InstlmntID"") FROM ""INV6"""))
    End Sub

    ''' <summary>Freight mode with discriminated tax: one freight row per jurisdiction.</summary>
    <Fact>
    Public Sub DiscriminatedFreightPerJurisdiction()
        Dim db = Start("avatax_doctax_discr", "Freight", ", ""U_taxdis"" = 'Y'")
        NewDocument("133", "CHI", "A1:100")
        Run("press 133 1")
        Assert.Equal("3:6.250000|4:1.750000|5:1.250000|6:1.000000", Text(db, "SELECT string_agg(""ExpnsCode"" || ':' || ""LineTotal"", '|' ORDER BY ""ExpnsCode"") FROM ""INV3"""))
        Assert.Equal(10.25D, Transaction("1").totalTax)
    End Sub

    ''' <summary>LineItem mode: the tax is a line of the settings' tax item.</summary>
    <Fact>
    Public Sub LineItemModeAddsTaxLine()
        Dim db = Start("avatax_doctax_line", "LineItem")
        NewDocument("133", "", "A1:100")
        Run("press 133 1")
        Assert.Equal("A1:100.000000|TAX:10.250000", Text(db, "SELECT string_agg(""ItemCode"" || ':' || ""LineTotal"", '|' ORDER BY ""LineNum"") FROM ""INV1"""))
        Assert.Equal("110.250000|0", Text(db, "SELECT ""DocTotal"" || '|' || (SELECT COUNT(*) FROM ""INV3"") FROM ""OINV"""))
    End Sub

    ''' <summary>ExternalTax mode: the lines take the ERP's sales tax code (the exempt code when they have no tax), their
    ''' tax and its jurisdiction amounts under the settings' authorities.</summary>
    <Fact>
    Public Sub ExternalTaxModeSetsLineTaxAndJurisdictions()
        Dim db = Start("avatax_doctax_ext", "ExternalTax", ", ""U_extax"" = 'EXT', ""U_atextc"" = 'EXEMPT', ""U_extaxsta"" = 'WA -- State', ""U_extaxstat"" = 1, ""U_extaxcty"" = 'SEA -- City', ""U_extaxctyt"" = 3")
        NewDocument("133", "", "A1:100", "F1:20")
        Run("press 133 1")
        Assert.Equal("EXT:10.250000|EXEMPT:0.000000", Text(db, "SELECT string_agg(""TaxCode"" || ':' || ""VatSum"", '|' ORDER BY ""LineNum"") FROM ""INV1"""))
        Assert.Equal("WA/1:6.500000|SEA/3:3.750000", Text(db, "SELECT string_agg(""StaCode"" || '/' || ""StaType"" || ':' || ""TaxSum"", '|' ORDER BY ""StaType"") FROM ""INV4"""))
        Assert.Equal("130.250000|10.250000", Text(db, "SELECT ""DocTotal"" || '|' || ""VatSum"" FROM ""OINV"""))
    End Sub

    ''' <summary>Event-specific mode: the Calculate button sets only the document's tax fields.</summary>
    <Fact>
    Public Sub EventSpecificSetsOnlyTaxFields()
        Start("avatax_doctax_event", "EventSpecific")
        NewDocument("133", "", "A1:100")
        Assert.Contains("[status:success] AvaTax: tax 10.25 calculated", Run("press 133 btnCalcTax"))
        Dim shown = Run("show 133")
        Assert.Contains("1 | A1 | Widget | 1 | 100 | 100 |  |  |  | 10.25 | 10.25 | P0000000", shown)
        Assert.Contains("DocTotal     edit           = 100", shown)
    End Sub

    ''' <summary>An invoice without lines is not calculated and the client refuses it.</summary>
    <Fact>
    Public Sub InvoiceWithoutLinesIsRefused()
        Dim db = Start("avatax_doctax_nolines", "Freight")
        NewDocument("133", "")
        Dim pressed = Run("press 133 1")
        Assert.Contains("[status:warning] AvaTax: the document has no lines to calculate", pressed)
        Assert.Contains("[status:error] Document must contain at least one row", pressed)
        Assert.Equal("0", Text(db, "SELECT COUNT(*) FROM ""OINV"""))
    End Sub

    ''' <summary>A cancellation is recorded under "C" and its own DocNum, its amounts negated.</summary>
    <Fact>
    Public Sub CancellationIsRecordedWithCPrefix()
        Start("avatax_doctax_cancel", "Freight")
        NewDocument("133", "", "A1:100")
        Run("press 133 1")
        Run("close 133")
        Run("open 133 1")
        Run("menu 1284")
        Assert.Contains("[status:success] AvaTax: tax 10.25 recorded as C2 (Committed)", Run("press 133 1"))
        Assert.Equal(-10.25D, Transaction("C2").totalTax)
        Assert.Equal(DocumentType.SalesInvoice, Transaction("C2").type)
    End Sub

End Class
