' Tax-service replacement: the exemption-certificate calls (customers, certificates and their PDF, catalogues, requests) on the local store.
Imports System.Text

Namespace Avalara.AvaTax.RestClient

    Partial Public Class AvaTaxClient

        ''' <summary>The account's company with this id; refuses a company the login does not own.</summary>
        Private Function CompanyOf(store As TaxServiceStore, companyId As Integer) As CompanyModel
            Dim account = Authenticate(store)
            Dim company = store.companies.FirstOrDefault(Function(c) c.id = companyId AndAlso c.accountId = account.accountId)
            If company Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Company " & companyId & " not found")
            Return company
        End Function

        Private Shared Function FindCustomer(store As TaxServiceStore, companyId As Integer, customerCode As String) As CustomerModel
            Dim customer = store.customers.FirstOrDefault(Function(c) c.companyId = companyId AndAlso String.Equals(c.customerCode, customerCode, StringComparison.OrdinalIgnoreCase))
            If customer Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Customer " & customerCode & " not found")
            Return customer
        End Function

        ''' <summary>The zones of the customer as the catalogue has them; refuses a zone the catalogue lacks.</summary>
        Private Shared Function CatalogueZones(zones As List(Of ExposureZoneModel)) As List(Of ExposureZoneModel)
            If zones Is Nothing Then Return New List(Of ExposureZoneModel)
            Dim catalogue = EcmCatalogues.Load().exposureZones
            Return zones.Select(Function(z)
                                    Dim found = catalogue.FirstOrDefault(Function(c) c.id = z.id OrElse (z.id = 0 AndAlso c.name = z.name))
                                    If found Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Exposure zone " & If(z.id <> 0, z.id.ToString(), z.name) & " not found")
                                    Return found
                                End Function).ToList()
        End Function

        ''' <summary>The company's customers ordered by code: top of them after skip; count is the total.</summary>
        Public Function QueryCustomers(companyId As Integer, top As Integer, skip As Integer) As FetchResult(Of CustomerModel)
            ' Every call here loads and saves the local store instead of sending a request to the
            ' AvaTax service, as the library's client does. Paging takes only top and skip over
            ' the list sorted by code, with none of the filter or ordering arguments the library
            ' offers.
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim list = store.customers.Where(Function(c) c.companyId = companyId).OrderBy(Function(c) c.customerCode, StringComparer.OrdinalIgnoreCase).ToList()
            Return New FetchResult(Of CustomerModel) With {.count = list.Count, .value = list.Skip(skip).Take(top).ToList()}
        End Function

        ''' <summary>Adds the customers; refuses one without code or name, or whose code exists ("DuplicateEntry").</summary>
        Public Function CreateCustomers(companyId As Integer, customers As List(Of CustomerModel)) As List(Of CustomerModel)
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            For Each c In customers
                If String.IsNullOrWhiteSpace(c.customerCode) Then Throw New AvaTaxError("ValueRequiredError: customerCode is required")
                If String.IsNullOrWhiteSpace(c.name) Then Throw New AvaTaxError("ValueRequiredError: name is required (customer " & c.customerCode & ")")
                If store.customers.Any(Function(x) x.companyId = companyId AndAlso String.Equals(x.customerCode, c.customerCode, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New AvaTaxError("DuplicateEntry: Customer " & c.customerCode & " already exists")
                End If
                c.exposureZones = CatalogueZones(c.exposureZones)
                c.id = If(store.customers.Count = 0, 1, store.customers.Max(Function(x) x.id) + 1)
                c.companyId = companyId
                c.createdDate = Date.Now
                c.modifiedDate = c.createdDate
                store.customers.Add(c)
            Next
            store.Save()
            Return customers
        End Function

        ''' <summary>Replaces the stored customer's data (id and creation date stay); refuses an unknown code.</summary>
        Public Function UpdateCustomer(companyId As Integer, customerCode As String, model As CustomerModel) As CustomerModel
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim existing = FindCustomer(store, companyId, customerCode)
            If String.IsNullOrWhiteSpace(model.name) Then Throw New AvaTaxError("ValueRequiredError: name is required (customer " & customerCode & ")")
            model.exposureZones = CatalogueZones(model.exposureZones)
            model.id = existing.id
            model.companyId = companyId
            model.customerCode = existing.customerCode
            model.createdDate = existing.createdDate
            model.modifiedDate = Date.Now
            store.customers(store.customers.IndexOf(existing)) = model
            store.Save()
            Return model
        End Function

        Public Function DeleteCustomer(companyId As Integer, customerCode As String) As CustomerModel
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim existing = FindCustomer(store, companyId, customerCode)
            store.customers.Remove(existing)
            store.Save()
            Return existing
        End Function

        ''' <summary>The company's certificates, each with its customers, zone and reasons.</summary>
        Public Function QueryCertificates(companyId As Integer) As FetchResult(Of CertificateModel)
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim list = store.certificates.Where(Function(c) c.companyId = companyId).OrderBy(Function(c) c.id).ToList()
            Return New FetchResult(Of CertificateModel) With {.count = list.Count, .value = list}
        End Function

        ''' <summary>The certificates that name this customer; refuses a customer the service does not hold.</summary>
        Public Function ListCertificatesForCustomer(companyId As Integer, customerCode As String) As FetchResult(Of CertificateModel)
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim customer = FindCustomer(store, companyId, customerCode)
            Dim list = store.certificates.Where(Function(c) c.companyId = companyId AndAlso c.customers IsNot Nothing AndAlso
                                                    c.customers.Any(Function(x) String.Equals(x.customerCode, customer.customerCode, StringComparison.OrdinalIgnoreCase))).OrderBy(Function(c) c.id).ToList()
            Return New FetchResult(Of CertificateModel) With {.count = list.Count, .value = list}
        End Function

        ''' <summary>The certificate as a one-page PDF written from its stored data.</summary>
        Public Function DownloadCertificateImage(companyId As Integer, id As Integer) As FileResult
            ' Unlike the AvaTax service, which returns the certificate's filed image and takes
            ' page and preview-type arguments, this builds a new one-page PDF from the stored
            ' fields.
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim cert = store.certificates.FirstOrDefault(Function(c) c.companyId = companyId AndAlso c.id = id)
            If cert Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Certificate " & id & " not found")
            Dim lines As New List(Of String) From {
                "Customers: " & If(cert.customers Is Nothing, "", String.Join(", ", cert.customers.Select(Function(c) c.customerCode & If(c.name Is Nothing, "", " " & c.name)))),
                "Exposure zone: " & If(cert.exposureZone Is Nothing, "", cert.exposureZone.name & " (" & cert.exposureZone.region & ", " & cert.exposureZone.country & ")"),
                "Exempt reason: " & If(cert.exemptionReason Is Nothing, "", cert.exemptionReason.name),
                "Exempt percentage: " & cert.exemptPercentage.ToString(Globalization.CultureInfo.InvariantCulture),
                "Signed: " & cert.signedDate.ToString("yyyy-MM-dd") & "    Expires: " & cert.expirationDate.ToString("yyyy-MM-dd"),
                "Status: " & cert.status & "    Valid: " & If(cert.valid, "yes", "no") & "    Verified: " & If(cert.verified, "yes", "no"),
                "File: " & cert.filename}
            Return New FileResult With {.Data = OnePagePdf("Exemption certificate " & cert.id, lines)}
        End Function

        ''' <summary>
        ''' The whole catalogue comes from the local file, with none of the filter, paging or
        ''' ordering arguments the library's list calls take.
        ''' </summary>
        Public Function ListExposureZones() As FetchResult(Of ExposureZoneModel)
            Authenticate(TaxServiceStore.Load())
            Dim list = EcmCatalogues.Load().exposureZones
            Return New FetchResult(Of ExposureZoneModel) With {.count = list.Count, .value = list}
        End Function

        Public Function ListExemptReasons() As FetchResult(Of ExemptionReasonModel)
            Authenticate(TaxServiceStore.Load())
            Dim list = EcmCatalogues.Load().exemptReasons
            Return New FetchResult(Of ExemptionReasonModel) With {.count = list.Count, .value = list}
        End Function

        Public Function ListCoverLetters() As FetchResult(Of CoverLetterModel)
            Authenticate(TaxServiceStore.Load())
            Dim list = EcmCatalogues.Load().coverLetters
            Return New FetchResult(Of CoverLetterModel) With {.count = list.Count, .value = list}
        End Function

        Public Function ListCertExpressInvitations(companyId As Integer) As FetchResult(Of CertExpressInvitationModel)
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim list = store.requests.Where(Function(r) r.companyId = companyId).OrderBy(Function(r) r.id).ToList()
            Return New FetchResult(Of CertExpressInvitationModel) With {.count = list.Count, .value = list}
        End Function

        ''' <summary>
        ''' Stores one request per invitation for a customer the service holds: the cover letter by title, the zones
        ''' and reasons by id (all from the catalogues); the recipient defaults to the customer's e-mail, which an
        ''' e-mail delivery needs.
        ''' </summary>
        Public Function CreateCertExpressInvitation(companyId As Integer, customerCode As String, invitations As List(Of CreateCertExpressInvitationModel)) As List(Of CertExpressInvitationModel)
            Dim store = TaxServiceStore.Load()
            CompanyOf(store, companyId)
            Dim customer = FindCustomer(store, companyId, customerCode)
            Dim catalogues = EcmCatalogues.Load()
            Dim created As New List(Of CertExpressInvitationModel)
            For Each inv In invitations
                If String.IsNullOrWhiteSpace(inv.coverLetterTitle) Then Throw New AvaTaxError("ValueRequiredError: coverLetterTitle is required")
                Dim letter = catalogues.coverLetters.FirstOrDefault(Function(l) l.title = inv.coverLetterTitle)
                If letter Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Cover letter '" & inv.coverLetterTitle & "' not found")
                Dim zones = If(inv.exposureZones, New List(Of Integer)).Select(Function(id)
                                                                                 Dim z = catalogues.exposureZones.FirstOrDefault(Function(x) x.id = id)
                                                                                 If z Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Exposure zone " & id & " not found")
                                                                                 Return z
                                                                             End Function).ToList()
                Dim reasons = If(inv.exemptReasons, New List(Of Integer)).Select(Function(id)
                                                                                   Dim r = catalogues.exemptReasons.FirstOrDefault(Function(x) x.id = id)
                                                                                   If r Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Exempt reason " & id & " not found")
                                                                                   Return r
                                                                               End Function).ToList()
                Dim recipient = If(String.IsNullOrWhiteSpace(inv.recipient), customer.emailAddress, inv.recipient)
                If inv.deliveryMethod = CertificateRequestDeliveryMethod.Email AndAlso String.IsNullOrWhiteSpace(recipient) Then
                    Throw New AvaTaxError("ValueRequiredError: recipient is required: customer " & customer.customerCode & " has no e-mail address")
                End If
                ' Only a status is recorded here: an e-mail delivery stays Queued and no mail goes
                ' out, whereas the AvaTax service sends the invitation itself.
                Dim request As New CertExpressInvitationModel With {
                    .id = If(store.requests.Count = 0, 1, store.requests.Max(Function(r) r.id) + 1),
                    .companyId = companyId,
                    .recipient = If(recipient, ""),
                    .customer = customer,
                    .coverLetter = letter,
                    .coverLettersOnly = zones.Count = 0 AndAlso reasons.Count = 0,
                    .deliveryMethod = inv.deliveryMethod,
                    .emailStatus = If(inv.deliveryMethod = CertificateRequestDeliveryMethod.Download, "Ready", "Queued"),
                    .exposureZones = zones,
                    .exemptReasons = reasons}
                store.requests.Add(request)
                created.Add(request)
            Next
            store.Save()
            Return created
        End Function

        ''' <summary>A one-page PDF (Helvetica) with a title and text lines.</summary>
        Private Shared Function OnePagePdf(title As String, lines As List(Of String)) As Byte()
            Dim esc = Function(t As String) New String(t.Select(Function(ch) If(AscW(ch) > 126, "?"c, ch)).ToArray()).Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
            Dim content As New StringBuilder()
            content.Append("BT /F1 18 Tf 72 720 Td (").Append(esc(title)).Append(") Tj /F1 11 Tf 0 -20 TL")
            For Each line In lines
                content.Append(" T* (").Append(esc(line)).Append(") Tj")
            Next
            content.Append(" ET")
            Dim objects = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Length - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                pdf.Append(o.ToString("D10")).Append(" 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(pdf.ToString())
        End Function

    End Class

End Namespace
