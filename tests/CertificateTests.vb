Imports System.IO
Imports Avalara.AvaTax.RestClient

''' <summary>
''' The exemption-certificate screens (menus VALRABEX_EcmCust, VALRABEX_EcmCert, VALRABEX_EcmViewData,
''' VALRABEX_ECMRequests) and the pick list, against the tax-service replacement's store and catalogues.
''' </summary>
Public Class CertificateTests
    ''' <summary>
    ''' Form type ids of the certificate screens; Pick is the pick list that the new-request form's
    ''' links open.
    ''' </summary>
    Private Const Cust = "VALRABEX_ATX_ECM_CUST", Cert = "VALRABEX_ATX_ECM_CERT", View = "VALRABEX_ATX_ECM_VWDT"
    Private Const Req = "VALRABEX_ATX_ECM_REQ", NewReq = "VALRABEX_ATX_ECM_NREQ", Pick = "VALRABEX_ATX_CFL"

    ''' <summary>Starts the add-on with a saved login to a service company and two ERP customers with ship-to
    ''' (C001 also bill-to) states; returns the company id.</summary>
    Private Shared Function Start(dbName As String) As Integer
        Dim db = StartAddon(dbName)
        Const companyId = 7
        ' Writes the login and service company id straight into the settings row rather than
        ' through the connection screen. AvataxSettings.Load then makes the add-on re-read the row
        ' so these values are used.
        Scalar(db, "UPDATE ""@VALRABEX_ATX_SETT"" SET ""U_Account"" = '1001', ""U_License"" = 'KEY-1001', ""U_byoption"" = 'A', ""U_Environment"" = 'S', ""U_comid"" = '" & companyId & "' WHERE ""Code"" = '1'")
        Valrabex.AvataxLogic.AvataxSettings.Load()
        ' C001 has ship-to Washington and bill-to Texas, C002 only ship-to California, and C002
        ' has no e-mail. The upsert test expects these states as zones: "Texas,Washington" for
        ' C001 and "California" for C002.
        Scalar(db, "INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""CardType"", ""E_Mail"", ""ShipToDef"", ""BillToDef"") VALUES " &
               "('C001', 'Alpha Stores', 'C', 'alpha@example.com', 'SHIP', 'BILL'), ('C002', 'Beta Foods', 'C', NULL, 'MAIN', NULL)")
        Scalar(db, "INSERT INTO ""CRD1"" (""CardCode"", ""Address"", ""AdresType"", ""Street"", ""City"", ""State"", ""ZipCode"", ""Country"") VALUES " &
               "('C001', 'SHIP', 'S', '1 Pike St', 'Seattle', 'WA', '98101', 'US'), ('C001', 'BILL', 'B', '2 Congress Ave', 'Austin', 'TX', '73301', 'US'), " &
               "('C002', 'MAIN', 'S', '3 Capitol Mall', 'Sacramento', 'CA', '95814', 'US')")
        Return companyId
    End Function

    ''' <summary>A customer the service holds but the ERP does not, with one certificate.</summary>
    Private Shared Sub SeedServiceCustomer(companyId As Integer)
        ' Writes straight into the store file, so the service knows C900 although the ERP does
        ' not. The zone is taken from the catalogue so the grid later shows its name, state and
        ' country ("Washington | WA | US").
        Dim store = TaxServiceStore.Load()
        Dim zone = EcmCatalogues.Load().exposureZones.First(Function(z) z.region = "WA")
        store.customers.Add(New CustomerModel With {.id = 1, .companyId = companyId, .customerCode = "C900", .name = "Existing Customer", .emailAddress = "c900@example.com"})
        store.certificates.Add(New CertificateModel With {.id = 7, .companyId = companyId, .signedDate = #1/15/2024#, .expirationDate = #1/15/2027#,
            .filename = "c900-wa.pdf", .valid = True, .exemptPercentage = 100, .status = "COMPLETE", .exposureZone = zone,
            .exemptionReason = New ExemptionReasonModel With {.id = 1, .name = "RESALE"}, .customers = New List(Of CustomerModel) From {New CustomerModel With {.customerCode = "C900", .name = "Existing Customer"}}})
        store.Save()
    End Sub

    Private Shared Function ServiceCustomer(code As String) As CustomerModel
        ' Loads the store anew on each call so it sees what the add-on saved; gives Nothing for an
        ' absent code, which the delete test uses.
        Return TaxServiceStore.Load().customers.FirstOrDefault(Function(c) c.customerCode = code)
    End Function

    ''' <summary>
    ''' Before the upsert both ERP customers show "No" in the grid's service column. After the
    ''' upsert (all rows selected, chkexpzbt ticked) a reload shows "Yes", and each customer's zones
    ''' follow its address states.
    ''' </summary>
    <Fact>
    Public Sub CustomersUpsertPageAndDelete()
        SeedServiceCustomer(Start("avatax_ecm_cust"))
        Run("menu VALRABEX_EcmCust")
        Run("press " & Cust & " btnLoad")
        Dim grid = Run("show " & Cust & " gridsap")
        Assert.Contains("| C001 | Alpha Stores | No |", grid)
        Assert.Contains("| C002 | Beta Foods | No |", grid)

        Run("press " & Cust & " btnChkAll")
        Run("check " & Cust & " chkexpzbt")
        Run("press " & Cust & " btnUpsert")
        Assert.Contains("[status:success] Operation completed", Run("wait"))
        Assert.Contains("| Y | Customer saved to ECM | C001 |", Run("show " & Cust & " gridsap"))
        Run("press " & Cust & " btnLoad")
        grid = Run("show " & Cust & " gridsap")
        Assert.Contains("| C001 | Alpha Stores | Yes |", grid)
        Assert.Contains("| C002 | Beta Foods | Yes |", grid)
        ' The zone names are sorted before joining, so the comparison does not depend on the order
        ' in which the zones were stored.
        Assert.Equal("Texas,Washington", String.Join(",", ServiceCustomer("C001").exposureZones.Select(Function(z) z.name).OrderBy(Function(n) n)))
        Assert.Equal("California", ServiceCustomer("C002").exposureZones.Single().name)

        ' The service tab now holds C001, C002 and C900. With two per page, page 1 shows C001 and
        ' C002, and Next shows only C900. Pressing Prev while already on page 1 must leave txtpage
        ' at 1.
        Run("press " & Cust & " foEcm")
        Run("set " & Cust & " txtperpg 2")
        Run("press " & Cust & " btnLoad")
        Run("press " & Cust & " btnPrev")
        grid = Run("show " & Cust & " gridcc")
        Assert.Contains("txtpage      edit           = 1", grid)
        Assert.Contains("| C001 | Alpha Stores |", grid)
        Assert.Contains("| C002 | Beta Foods |", grid)
        Run("press " & Cust & " btnNext")
        grid = Run("show " & Cust & " gridcc")
        Assert.Contains("| No | C900 | Existing Customer |", grid)
        Assert.DoesNotContain("C001", grid)

        ' The answer is queued before the delete so the confirmation gets option 1; only the
        ' selected row (C900) is removed, and C001 stays.
        Run("cell " & Cust & " gridcc Sel 0 Y")
        Run("answer 1")
        Run("press " & Cust & " btnDelete")
        Assert.Contains("| Y | Customer deleted at ECM |", Run("show " & Cust & " gridcc"))
        Assert.Null(ServiceCustomer("C900"))
        Assert.NotNull(ServiceCustomer("C001"))
    End Sub

    <Fact>
    Public Sub CustomersExistBeyondTheServiceFirstPage()
        Dim companyId = Start("avatax_ecm_cust1000")
        Dim store = TaxServiceStore.Load()
        ' C001 is added after 1000 other customers (A0001 to A1000), so the "Yes" status shows
        ' that the ERP grid's match against service customers reaches past the first 1000.
        For i = 1 To 1000
            store.customers.Add(New CustomerModel With {.id = i, .companyId = companyId, .customerCode = "A" & i.ToString("0000"), .name = "Customer " & i})
        Next
        store.customers.Add(New CustomerModel With {.id = 1001, .companyId = companyId, .customerCode = "C001", .name = "Alpha Stores"})
        store.Save()
        Run("menu VALRABEX_EcmCust")
        Run("press " & Cust & " btnLoad")
        Assert.Contains("| C001 | Alpha Stores | Yes |", Run("show " & Cust & " gridsap"))
    End Sub

    <Fact>
    Public Sub CertificatesListAndPreview()
        SeedServiceCustomer(Start("avatax_ecm_cert"))
        Run("menu VALRABEX_EcmCert")
        Run("press " & Cert & " btnLoad")
        Dim grid = Run("show " & Cert & " grid")
        ' Dates are shown as yyyyMMdd, and verified reads False because the seed never sets it.
        Assert.Contains("| 7 | View | C900 | 20240115 | 20270115 | c900-wa.pdf | True | False |", grid)
        Assert.Contains("| COMPLETE | Washington | WA | US | RESALE |", grid)

        Dim pdf = PreviewFirstRow("avatax_ecm_cert_pdf")
        Assert.StartsWith("%PDF-1.4", pdf)
        Assert.Contains("(Exemption certificate 7)", pdf)
        Assert.Contains("(Exposure zone: Washington \(WA, US\))", pdf)
    End Sub

    ''' <summary>
    ''' Certificate 8 belongs to C100, which sorts before C900. After sorting by customer code it is
    ''' row 0, so a preview of certificate 8 shows that the View link follows the displayed row and
    ''' not the load order.
    ''' </summary>
    <Fact>
    Public Sub CertificatePreviewFollowsSortedGrid()
        Dim companyId = Start("avatax_ecm_certsort")
        SeedServiceCustomer(companyId)
        Dim store = TaxServiceStore.Load()
        store.certificates.Add(New CertificateModel With {.id = 8, .companyId = companyId, .signedDate = #2/1/2024#, .expirationDate = #2/1/2027#,
            .filename = "c100-wa.pdf", .valid = True, .exemptPercentage = 100, .status = "COMPLETE", .exposureZone = store.certificates(0).exposureZone,
            .exemptionReason = store.certificates(0).exemptionReason, .customers = New List(Of CustomerModel) From {New CustomerModel With {.customerCode = "C100", .name = "Other Customer"}}})
        store.Save()
        Run("menu VALRABEX_EcmCert")
        Run("press " & Cert & " btnLoad")
        Run("sort " & Cert & " grid ""Customer Code""")
        Assert.Contains("  0 |  | 8 | View | C100 |", Run("show " & Cert & " grid"))
        Assert.Contains("(Exemption certificate 8)", PreviewFirstRow("avatax_ecm_certsort_pdf"))
    End Sub

    ''' <summary>Presses the View link of the certificates grid's first row in a fresh working directory; returns the
    ''' text of the PDF it wrote there.</summary>
    Private Shared Function PreviewFirstRow(dirName As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), dirName)
        ' The folder is emptied first so Single below finds only the file of this press; Single
        ' throws if none or several PDFs are there.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        Dim previous = Environment.CurrentDirectory
        ' The working directory is switched to the temp folder for the press and restored in
        ' Finally, so a failing press does not leave later tests running in the temp folder.
        Environment.CurrentDirectory = dir
        Try
            Run("link " & Cert & " grid View 0")
        Finally
            Environment.CurrentDirectory = previous
        End Try
        Return File.ReadAllText(Directory.GetFiles(dir, "*.pdf").Single())
    End Function

    <Fact>
    Public Sub ViewDataListsEachCatalogue()
        Start("avatax_ecm_view")
        Run("menu VALRABEX_EcmViewData")
        Run("press " & View & " btnLoad")
        ' With no catalogue chosen in cmbdata, the load lists three rows. The exempt reasons start
        ' with id 1 RESALE, and the exposure zones have twelve rows, the last being Washington
        ' with id 12.
        Assert.Contains("3 row(s)", Run("show " & View & " grid"))
        Run("select " & View & " cmbdata ""Exempt reasons""")
        Run("press " & View & " btnLoad")
        Assert.Contains("| 1 | RESALE", Run("show " & View & " grid"))
        Run("select " & View & " cmbdata ""Exposure zones""")
        Run("press " & View & " btnLoad")
        Dim grid = Run("show " & View & " grid")
        Assert.Contains("12 row(s)", grid)
        Assert.Contains("| 12 | Washington | Washington retail sales tax | WA | US", grid)
    End Sub

    <Fact>
    Public Sub RequestsListAndOpenNew()
        Dim companyId = Start("avatax_ecm_req")
        SeedServiceCustomer(companyId)
        Dim store = TaxServiceStore.Load()
        ' Seeds a request with coverLettersOnly True and the first catalogue cover letter, whose
        ' title is "Standard request" in the grid.
        store.requests.Add(New CertExpressInvitationModel With {.id = 4, .companyId = companyId, .recipient = "c900@example.com", .customer = store.customers(0),
            .coverLetter = EcmCatalogues.Load().coverLetters(0), .coverLettersOnly = True, .deliveryMethod = CertificateRequestDeliveryMethod.Email, .emailStatus = "Queued"})
        store.Save()
        Run("menu VALRABEX_ECMRequests")
        Run("press " & Req & " btnLoad")
        Assert.Contains("| 4 | Queued | Email | True | c900@example.com | C900 | Existing Customer | Standard request", Run("show " & Req & " grid"))
        Run("press " & Req & " btnNew")
        Assert.Contains(NewReq, Run("forms"))
    End Sub

    ''' <summary>
    ''' The customers are upserted first so C001 exists at the service before the request names it.
    ''' </summary>
    <Fact>
    Public Sub NewRequestWithZonesAndReason()
        Start("avatax_ecm_nreq")
        Run("menu VALRABEX_EcmCust")
        Run("press " & Cust & " btnLoad")
        Run("press " & Cust & " btnChkAll")
        Run("press " & Cust & " btnUpsert")
        Run("wait")
        Run("menu VALRABEX_ECMRequests")
        Run("press " & Req & " btnNew")
        Run("cfl " & NewReq & " txtbp C001")
        Run("press " & NewReq & " lnksellett")
        Run("select " & Pick & " grid 0")
        Run("press " & Pick & " btnChoose")
        Run("select " & NewReq & " cmbtype expexc")
        Run("press " & NewReq & " lnkselzone")
        ' Pick-list rows 1 and 11 of the zones give California and Washington, and row 0 of the
        ' reasons gives RESALE.
        Run("select " & Pick & " grid 1,11")
        Run("press " & Pick & " btnChoose")
        Run("press " & NewReq & " lnkselreas")
        Run("select " & Pick & " grid 0")
        Run("press " & Pick & " btnChoose")
        Assert.Contains("txtzone      edit           = California, Washington", Run("show " & NewReq))
        Run("answer 1")
        Assert.Contains("[status:success] Request successfully posted", Run("press " & NewReq & " btnpost"))

        ' The recipient is C001's e-mail from the ERP, and the new request shows coverLettersOnly
        ' False, unlike the seeded one.
        Dim request = TaxServiceStore.Load().requests.Single()
        Assert.Equal("C001|alpha@example.com|Standard request|California,Washington|RESALE", String.Join("|", request.customer.customerCode, request.recipient,
            request.coverLetter.title, String.Join(",", request.exposureZones.Select(Function(z) z.name)), String.Join(",", request.exemptReasons.Select(Function(r) r.name))))
        Run("press " & Req & " btnLoad")
        Assert.Contains("| Queued | Email | False | alpha@example.com | C001 | Alpha Stores | Standard request", Run("show " & Req & " grid"))
    End Sub

    ''' <summary>
    ''' While the pick list is open the certificate menu is refused ("cancelled"). Choosing rows 0
    ''' and 2 of the letters sets only "New customer welcome", while the reasons keep both choices.
    ''' Closing the pick list without choosing frees the menu again ("done").
    ''' </summary>
    <Fact>
    Public Sub PickListSelectsOneOrManyAndReleasesMenusOnClose()
        Start("avatax_ecm_pick")
        Run("menu VALRABEX_ECMRequests")
        Run("press " & Req & " btnNew")
        Run("press " & NewReq & " lnksellett")
        Assert.Contains("menu VALRABEX_EcmCert: cancelled", Run("menu VALRABEX_EcmCert"))
        Run("select " & Pick & " grid 0,2")
        Run("press " & Pick & " btnChoose")
        Assert.Contains("txtletter    edit           = New customer welcome", Run("show " & NewReq))

        Run("select " & NewReq & " cmbtype expexc")
        Run("press " & NewReq & " lnkselreas")
        Run("select " & Pick & " grid 0,2")
        Run("press " & Pick & " btnChoose")
        Assert.Contains("txtreas      edit           = RESALE, GOVERNMENT", Run("show " & NewReq))

        Run("press " & NewReq & " lnkselzone")
        Run("close " & Pick)
        Assert.Contains("menu VALRABEX_EcmCert: done", Run("menu VALRABEX_EcmCert"))
    End Sub

    <Fact>
    Public Sub RefusesPostWithoutCustomer()
        Start("avatax_ecm_nobp")
        Run("menu VALRABEX_ECMRequests")
        Run("press " & Req & " btnNew")
        Run("press " & NewReq & " lnksellett")
        Run("select " & Pick & " grid 0")
        Run("press " & Pick & " btnChoose")
        ' With a letter chosen but no business partner, the post is refused and no request reaches
        ' the store.
        Assert.Contains("[status:error] Select a business partner", Run("press " & NewReq & " btnpost"))
        Assert.Empty(TaxServiceStore.Load().requests)
    End Sub

    <Fact>
    Public Sub CustomersTaxFilterClearsToAll()
        Start("avatax_ecm_filter")
        ' C002 is marked 'N' in VatStatus, so the filter N must leave out C001; choosing the empty
        ' value must bring every customer back.
        Run("sql UPDATE ""OCRD"" SET ""VatStatus"" = 'N' WHERE ""CardCode"" = 'C002'")
        Assert.DoesNotContain("[status:error]", Run("menu VALRABEX_EcmCust"))
        Run("select " & Cust & " cmbtax N")
        Run("press " & Cust & " btnLoad")
        Assert.DoesNotContain("C001", Run("show " & Cust & " gridsap"))
        Run("select " & Cust & " cmbtax """"")
        Run("press " & Cust & " btnLoad")
        Assert.Contains("| C001 | Alpha Stores |", Run("show " & Cust & " gridsap"))
    End Sub

    <Fact>
    Public Sub CustomersDeleteAnsweredNoKeepsThem()
        SeedServiceCustomer(Start("avatax_ecm_delno"))
        Run("menu VALRABEX_EcmCust")
        Run("press " & Cust & " foEcm")
        Run("press " & Cust & " btnLoad")
        Run("cell " & Cust & " gridcc Sel 0 Y")
        ' Option 2 declines the delete confirmation: no error is shown and C900 stays in the
        ' store.
        Run("answer 2")
        Assert.DoesNotContain("[status:error]", Run("press " & Cust & " btnDelete"))
        Assert.NotNull(ServiceCustomer("C900"))
    End Sub
End Class
