Imports Avalara.AvaTax.RestClient

''' <summary>
''' Address validation: the button on the business-partner form and the bulk address validator (menu
''' VALRABEX_AvaTaxMnBpBV).
''' </summary>
Public Class AddressValidationTests
    ''' <summary>
    ''' Form type id of the bulk validator; every command below that targets it is built by
    ''' appending the item id to this constant.
    ''' </summary>
    Private Const Bulk = "VALRABEX_ATX_BPBV"

    ''' <summary>A started add-on with a saved service login (connection screen), "AVATAX" as the address tax
    ''' code and two customers: C100 with a lower-case, abbreviated ship-to address and C200 with one the
    ''' service cannot place.</summary>
    Private Shared Function Start(dbName As String) As String
        Dim db = StartAddon(dbName)
        ' The tests below expect this code in the address's TaxCode after a validation, both on
        ' the form and in the database.
        Scalar(db, "update ""@VALRABEX_ATX_SETT"" set ""U_fTxCod"" = 'AVATAX' where ""Code"" = '1'")
        ' Saves a login to account 1001 with key KEY-1001 through the connection screen (account
        ' option, press item 1, close), so the later validation calls run under that account.
        Run("menu VALRABEX_AvaTaxMnConn")
        Run("check VALRABEX_ATX_CONN rbAccount")
        Run("set VALRABEX_ATX_CONN txtAcct 1001")
        Run("set VALRABEX_ATX_CONN txtLic KEY-1001")
        Run("press VALRABEX_ATX_CONN 1")
        Run("close VALRABEX_ATX_CONN")
        ' Both customers are in group 100; group 200 gets no customer here, only C300 from the
        ' filter test, so that test can show a group filter dropping it.
        Scalar(db, "insert into ""OCRG"" values (100, 'Retail', 'C'), (200, 'Other', 'C');
            insert into ""OCRD"" (""CardCode"", ""CardName"", ""GroupCode"") values ('C100', 'Lower Case', 100), ('C200', 'Nowhere', 100);
            insert into ""CRD1"" (""CardCode"", ""Address"", ""AdresType"", ""LineNum"", ""Street"", ""City"", ""ZipCode"", ""State"", ""Country"") values
              ('C100', 'Ship', 'S', 0, '100 n main st.', 'seattle', '98101', 'wa', 'us'),
              ('C200', 'Ship', 'S', 0, '1 nowhere rd', 'springfield', '99999', 'ZZ', 'US')")
        Return db
    End Function

    ''' <summary>
    ''' The button validates the open partner's ship-to address: the lower-case, abbreviated input
    ''' comes back upper-case and expanded ("n main st." becomes "NORTH MAIN STREET"), with the tax
    ''' code, today's date as yyyyMMdd and a latitude filled in, and the form is left in update mode
    ''' because its fields were changed.
    ''' </summary>
    <Fact>
    Public Sub ButtonWritesNormalisedAddressToForm()
        Start("avatax_addr_button")
        Run("open 134 C100")
        Assert.Contains("[status:success] Address validated.", Run("press 134 btnValAdd"))
        Dim shown = Run("show 134")
        Assert.Contains("Street       edit           = 100 NORTH MAIN STREET", shown)
        Assert.Contains("City         edit           = SEATTLE", shown)
        Assert.Contains("State        edit           = WA", shown)
        Assert.Contains("TaxCode      edit           = AVATAX", shown)
        Assert.Contains("ValDate      edit           = " & Date.Today.ToString("yyyyMMdd"), shown)
        Assert.Contains("Latitude     edit           = 47.6101", shown)
        Assert.Contains("mode=fm_UPDATE_MODE", shown)
    End Sub

    ''' <summary>
    ''' A refused address keeps the street as typed and the form stays in OK mode, showing nothing
    ''' was written; the message carries the service's reason, AddressNotGeocoded.
    ''' </summary>
    <Fact>
    Public Sub ButtonShowsRefusalOfUnplaceableAddress()
        Start("avatax_addr_refused")
        Run("open 134 C200")
        Assert.Contains("[status:error] Address validation failed. AddressNotGeocoded", Run("press 134 btnValAdd"))
        Dim shown = Run("show 134")
        Assert.Contains("Street       edit           = 1 nowhere rd", shown)
        Assert.Contains("mode=fm_OK_MODE", shown)
    End Sub

    ''' <summary>
    ''' The bulk run loads both partners through the choose-from-list, selects every row and ticks
    ''' chkTaxCode so the tax code is written too; wait lets the run finish before the grid is read.
    ''' </summary>
    <Fact>
    Public Sub BulkRunWritesBackValidAddressesAndReportsFailures()
        Dim db = Start("avatax_addr_bulk")
        Run("menu VALRABEX_AvaTaxMnBpBV")
        Run("cfl " & Bulk & " txtbp C100,C200")
        Run("press " & Bulk & " btnLoad")
        Run("press " & Bulk & " btnChkAll")
        Run("check " & Bulk & " chkTaxCode")
        Run("press " & Bulk & " btnDo")
        Run("wait")
        Dim shown = Run("show " & Bulk)
        Assert.Contains("| C100 | Lower Case | Ship | S | 100 n main st. | 98101 | seattle | wa | us |  |  | Success | Address updated. Tax code updated. Validation succeed.  | 100 NORTH MAIN STREET | 98101 | SEATTLE | WA | US", shown)
        ' The tax code is written even when validation fails, so C200 reports "Tax code updated."
        ' in a Failed row.
        Assert.Contains("| C200 | Nowhere | Ship | S | 1 nowhere rd | 99999 | springfield | ZZ | US |  |  | Failed | Tax code updated. Validation failed. AddressNotGeocoded", shown)
        Assert.Contains("Process completed.", shown)
        ' The database stores the validation date as yyyy-MM-dd, while the form shows yyyyMMdd.
        Assert.Equal("100 NORTH MAIN STREET|SEATTLE|WA|US|AVATAX|" & Date.Today.ToString("yyyy-MM-dd") & "|47.6101",
                     Scalar(db, "select concat_ws('|', ""Street"", ""City"", ""State"", ""Country"", ""TaxCode"", ""U_VALRABEX_VALDATE"", ""U_VALRABEX_LAT"") from ""CRD1"" where ""CardCode"" = 'C100'"))
        ' concat_ws skips nulls, so the coalesce is needed: with a null date the result ends in a
        ' bare "|" ("1 nowhere rd|AVATAX|"); without it the string would be "1 nowhere rd|AVATAX"
        ' and the null would go unseen.
        Assert.Equal("1 nowhere rd|AVATAX|", Scalar(db, "select concat_ws('|', ""Street"", ""TaxCode"", coalesce(cast(""U_VALRABEX_VALDATE"" as text), '')) from ""CRD1"" where ""CardCode"" = 'C200'"))
        Assert.Contains("closed " & Bulk, Run("close " & Bulk))
    End Sub

    ''' <summary>
    ''' Adds three addresses that the filters must drop: C101's ship-to, already validated on
    ''' 2024-06-01 (after the since date 20240101), C100's bill-to (wrong address type), and C300's
    ''' ship-to (group 200). Only the two never-validated ship-to rows of group 100 remain.
    ''' </summary>
    <Fact>
    Public Sub BulkFilterKeepsOnlyMatchingAddresses()
        Dim db = Start("avatax_addr_filter")
        Scalar(db, "insert into ""OCRD"" (""CardCode"", ""CardName"", ""GroupCode"") values ('C101', 'Validated', 100), ('C300', 'Other group', 200);
            insert into ""CRD1"" (""CardCode"", ""Address"", ""AdresType"", ""LineNum"", ""Street"", ""City"", ""ZipCode"", ""State"", ""Country"", ""U_VALRABEX_VALDATE"") values
              ('C101', 'Ship', 'S', 0, '1 pine st', 'tacoma', '98402', 'WA', 'US', '2024-06-01'),
              ('C100', 'Bill', 'B', 1, '1 pine st', 'tacoma', '98402', 'WA', 'US', null),
              ('C300', 'Ship', 'S', 0, '1 pine st', 'tacoma', '98402', 'WA', 'US', null)")
        Run("menu VALRABEX_AvaTaxMnBpBV")
        Run("select " & Bulk & " cmbbpgrp 100")
        Run("select " & Bulk & " cmbAddType ""Ship to""")
        Run("set " & Bulk & " txtsince 20240101")
        Run("press " & Bulk & " btnLoad")
        Dim shown = Run("show " & Bulk)
        Assert.Contains("data table dtgrid, 2 row(s)", shown)
        Assert.Contains("| C100 | Lower Case | Ship | S |", shown)
        Assert.Contains("| C200 | Nowhere | Ship | S |", shown)
    End Sub
End Class
