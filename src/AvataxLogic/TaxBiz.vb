' Tax-service work on the ERP's sales documents: calculate, audit, adjust, reconcile, commit; and address resolution.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.AvataxLogic.Models
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class TaxBiz

        ''' <summary>
        ''' Event-specific mode: calculates the document on the form and sets only its tax fields (UDFs), without putting
        ''' the tax on freight, lines or tax codes; after an add (isFormDataEvent) records it with the service instead.
        ''' returnObject: the service's TransactionModel. Errors come back as a failed result.
        ''' </summary>
        Public Shared Function CalculateForDocument(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean) As FunctionResult
            Return VisualBiz.FormTaxCalculate(form, isFormDataEvent, isCancelInvoice, False, False)
        End Function

        ''' <summary>The service's type of the document: recorded (an invoice type) or an estimate (an order type, not stored).</summary>
        Public Shared Function TransactionTypeGet(doc As TaxDocumentModel, recorded As Boolean) As DocumentType
            If recorded Then Return If(doc.IsReturn, DocumentType.ReturnInvoice, DocumentType.SalesInvoice)
            Return If(doc.IsReturn, DocumentType.ReturnOrder, DocumentType.SalesOrder)
        End Function

        ''' <summary>The document's code in the service: its DocNum, after "DP" for a down payment and "C" for a cancellation.</summary>
        Public Shared Function TransactionCodeGet(doc As TaxDocumentModel) As String
            Return If(doc.IsCancel, "C", "") & If(doc.FormType = "65300", "DP", "") & doc.DocNum
        End Function

        ''' <summary>The service request for the document: amounts times the document's sign (negative on returns).</summary>
        Public Shared Function TransactionRequestBuild(doc As TaxDocumentModel, type As DocumentType, commit As Boolean) As CreateTransactionModel
            Dim address = Function(a As AvataxAddressRequestModel) If(a Is Nothing, Nothing, New AddressLocationInfo With {
                .line1 = a.Line1, .city = a.City, .region = a.Region, .postalCode = a.PostalCode, .country = a.Country})
            Return New CreateTransactionModel With {
                .code = TransactionCodeGet(doc), .type = type, .companyCode = AvataxSettings.CompanyCode, .date = doc.DocDate,
                .customerCode = doc.CustomerCode, .entityUseCode = doc.EntityUseCode, .exemptionNo = doc.ExemptionNo, .commit = commit,
                .currencyCode = doc.Currency, .addresses = New AddressesModel With {.shipFrom = address(doc.ShipFrom), .shipTo = address(doc.ShipTo)},
                .lines = doc.Lines.Select(Function(l) New LineItemModel With {
                    .number = l.Number, .quantity = l.Quantity, .amount = doc.Sign * l.Amount, .taxCode = l.TaxCode,
                    .itemCode = l.ServiceItemCode, .description = l.Description}).ToList()}
        End Function

        ''' <summary>Sends the request to the service. returnObject: the TransactionModel; a refusal is a failed result with its text.</summary>
        Public Shared Function TransactionCreate(request As CreateTransactionModel, client As AvaTaxClient) As FunctionResult
            Dim result As New FunctionResult
            Try
                result.SetSucceed(CObj(client.CreateTransaction(request)))
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "TaxBiz.TransactionCreate", False)
                result.SetFailed(ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Writes one record of a calculation to the log tables: the request and result (@VALRABEX_ATX_LOG), its lines (LOG1)
        ''' and their jurisdictions (LOG2). A failure to log goes only to the log file.
        ''' </summary>
        Public Shared Sub CalculationLog(doc As TaxDocumentModel, request As CreateTransactionModel, transaction As TransactionModel, errorText As String, method As String)
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                If doc Is Nothing Then Return
                Dim n = Function(v As Decimal) v.ToString(Globalization.CultureInfo.InvariantCulture)
                rs = Globals.RunQuery("TaxLogNextKey")
                Dim key = CInt(rs.Fields.Item("Next").Value)
                Globals.ReleaseObject(rs)
                Dim shipTo = If(doc.ShipTo, New AvataxAddressRequestModel)
                Dim ok = transaction IsNot Nothing AndAlso String.IsNullOrEmpty(errorText)
                rs = Globals.RunQuery("TaxLogAdd", key, If(request?.type.ToString(), ""), If(doc.CustomerCode, ""), doc.ExemptionNo, doc.EntityUseCode,
                    AvataxSettings.CompanyCode, TransactionCodeGet(doc), doc.DocDate.ToString("yyyyMMdd"), If(request IsNot Nothing AndAlso request.commit, "Y", "N"),
                    If(shipTo.Line1, ""), If(shipTo.City, ""), If(shipTo.Region, ""), If(shipTo.Country, ""), If(shipTo.PostalCode, ""),
                    If(ok, "S", "E"), Left(If(errorText, ""), 200), If(ok, n(transaction.totalAmount), ""), If(ok, n(transaction.totalExempt), ""),
                    If(ok, n(transaction.totalTaxable), ""), If(ok, n(transaction.totalTax), ""), doc.DocEntry.ToString(), doc.FormType,
                    method, Left(Environment.MachineName, 200), If(ok AndAlso transaction.id <> 0, transaction.id.ToString(), ""))
                Globals.ReleaseObject(rs)
                If request Is Nothing Then Return
                Dim lineId = 0, jurisId = 0
                For Each l In request.lines
                    Dim res = If(ok, transaction.lines.FirstOrDefault(Function(x) x.lineNumber = l.number), Nothing)
                    lineId += 1
                    rs = Globals.RunQuery("TaxLogLineAdd", key, lineId, l.number, If(l.itemCode, ""), n(l.quantity), n(l.amount), request.entityUseCode,
                        request.exemptionNo, Left(If(l.description, ""), 200), If(l.taxCode, ""), If(res?.taxCode, ""), If(res Is Nothing, "", n(res.exemptAmount)),
                        If(res Is Nothing, "", n(res.taxableAmount)), If(res Is Nothing, "", n(res.details.Sum(Function(d) d.rate))), If(res Is Nothing, "", n(res.tax)))
                    Globals.ReleaseObject(rs)
                    If res Is Nothing Then Continue For
                    For Each d In res.details
                        jurisId += 1
                        rs = Globals.RunQuery("TaxLogJurisdictionAdd", key, jurisId, l.number, d.jurisdictionType.ToString(), If(d.jurisCode, ""), If(d.jurisName, ""),
                            n(d.taxableAmount), n(d.nonTaxableAmount), n(d.exemptAmount), n(d.rate), n(d.tax), If(d.country, ""), If(d.region, ""), If(d.taxName, ""))
                        Globals.ReleaseObject(rs)
                    Next
                Next
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "TaxBiz.CalculationLog", False)
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Sub

        ''' <summary>returnObject: the address as the tax service resolved it.</summary>
        Public Shared Function ResolveAddress(req As AvataxAddressRequestModel, client As AvaTaxClient) As FunctionResult
            Dim result As New FunctionResult
            Try
                Dim info As New AddressValidationInfo With {.line1 = req.Line1, .city = req.City, .region = req.Region, .postalCode = req.PostalCode, .country = req.Country}
                result.SetSucceed(CObj(client.ResolveAddressPost(info)))
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "TaxBiz.ResolveAddress", False)
                result.SetFailed(ex)
            End Try
            Return result
        End Function

        ''' <summary>returnObject: the AuditTransactionModel of the document's transaction; a failed result when the service has none.</summary>
        Public Shared Function AuditDocument(companyCode As String, documentCode As String, docType As DocumentType, client As AvaTaxClient) As FunctionResult
            Dim result As New FunctionResult
            Try
                result.SetSucceed(CObj(client.AuditTransaction(companyCode, documentCode, docType)))
            Catch ex As Exception
                result.SetFailed(ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Recalculates the ERP document (read by DocEntry and object type) and replaces its transaction in the service,
        ''' keeping the code; committed when commit is "C"; the document's tax UDF as AddTaxToUdfReconcile says. The service
        ''' always recalculates (recalculate is True at the only caller).
        ''' </summary>
        Public Shared Function AdjustTransaction(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, recalculate As Boolean, commit As String, cancelInvoice As Boolean, usePaymentDate As Boolean, client As AvaTaxClient) As FunctionResult
            Return DocumentSend(docEntry, sapDocType, documentCode, cancelInvoice, AvataxSettings.AddTaxToUdfReconcile, commit, usePaymentDate, client, True)
        End Function

        ''' <summary>
        ''' Records the ERP document (read by DocEntry and object type) with the service as the document-tax job records it
        ''' after an add: committed when commit is "C", dated its last payment when usePaymentDate and it has one; writes the
        ''' tax into the document's U_VALRABEX_TAXSATAX when addTaxToUdf. returnObject: a text telling what was done.
        ''' </summary>
        Public Shared Function ReconcileDocument(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, addTaxToUdf As Boolean, commit As String, usePaymentDate As Boolean, client As AvaTaxClient) As FunctionResult
            Return DocumentSend(docEntry, sapDocType, documentCode, cancelInvoice, addTaxToUdf, commit, usePaymentDate, client, False)
        End Function

        ''' <summary>Commits the document's transaction; the service refuses an unknown one. returnObject: the TransactionModel.</summary>
        Public Shared Function CommitTransaction(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, client As AvaTaxClient) As FunctionResult
            Dim result As New FunctionResult
            Try
                Dim key = DocumentKeyGet(sapDocType, documentCode, cancelInvoice)
                result.SetSucceed(CObj(client.CommitTransaction(AvataxSettings.CompanyCode, TransactionCodeGet(key), TransactionTypeGet(key, True))))
            Catch ex As Exception
                result.SetFailed(ex)
            End Try
            Return result
        End Function

        ' Reconcile (adjust False) or adjust (True) one ERP document; one log record either way.
        Private Shared Function DocumentSend(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, addTaxToUdf As Boolean, commit As String, usePaymentDate As Boolean, client As AvaTaxClient, adjust As Boolean) As FunctionResult
            Dim result As New FunctionResult
            Dim doc As TaxDocumentModel = Nothing
            Dim request As CreateTransactionModel = Nothing
            Dim t As TransactionModel = Nothing
            Try
                doc = DocumentFromDatabase(docEntry, sapDocType, documentCode, cancelInvoice, usePaymentDate)
                If doc.Lines.Count = 0 Then Throw New InvalidOperationException("The document has no lines to calculate")
                request = TransactionRequestBuild(doc, TransactionTypeGet(doc, True), If(commit, "").Trim.ToUpper = "C")
                t = If(adjust, client.AdjustTransaction(request.companyCode, request.code, request.type, request), client.CreateTransaction(request))
                Dim tax = doc.Sign * t.totalTax
                If addTaxToUdf Then
                    Globals.ReleaseObject(Globals.RunQuery("TaxBizTaxUdfUpdate", Data.SapFormGetMainDatatable(doc.FormType), tax.ToString(Globalization.CultureInfo.InvariantCulture), docEntry))
                End If
                result.SetSucceed(CObj(String.Format(Globalization.CultureInfo.InvariantCulture, "Document {0} as {1} ({2}), tax {3:0.00}{4}.",
                    If(adjust, "adjusted", "posted"), request.code, t.status, tax, If(addTaxToUdf, ", written to the document", ""))))
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "TaxBiz." & If(adjust, "AdjustTransaction", "ReconcileDocument"), False)
                result.SetFailed(ex)
            End Try
            CalculationLog(doc, request, t, result.error, If(adjust, "Adjust", "Reconcile"))
            Return result
        End Function

        ''' <summary>The document's key (form type of its object type, DocNum, return, cancellation), enough for its code and type in the service.</summary>
        Private Shared Function DocumentKeyGet(sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean) As TaxDocumentModel
            Dim formType As String
            Select Case sapDocType
                Case SAPbobsCOM.BoObjectTypes.oInvoices : formType = "133"
                Case SAPbobsCOM.BoObjectTypes.oCreditNotes : formType = "179"
                Case SAPbobsCOM.BoObjectTypes.oDownPayments : formType = "65300"
                Case Else : Throw New ArgumentException("Documents of object type " & CInt(sapDocType) & " are not reconciled")
            End Select
            Return New TaxDocumentModel With {.FormType = formType, .DocNum = documentCode, .IsCancel = cancelInvoice, .IsReturn = formType = "179"}
        End Function

        ''' <summary>
        ''' The ERP document by DocEntry and object type, read from its tables (header, lines, freight rows, addresses) and
        ''' built as VisualBiz builds a form's document, with warehouses and freights from Cache; its code is documentCode
        ''' and, with usePaymentDate, its date that of its last payment (when it has one).
        ''' </summary>
        Private Shared Function DocumentFromDatabase(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, usePaymentDate As Boolean) As TaxDocumentModel
            Dim key = DocumentKeyGet(sapDocType, documentCode, cancelInvoice)
            Dim table = Data.SapFormGetMainDatatable(key.FormType)
            Dim stem = table.Substring(1)
            Dim sets As New List(Of SAPbobsCOM.Recordset)
            Try
                For Each t In {table, stem & "1", stem & "3", stem & "12"}
                    sets.Add(Globals.RunQuery("TaxBizDocumentRecordsGet", t, docEntry, If(t = table OrElse t = stem & "12", "DocEntry", "LineNum")))
                Next
                If sets(0).RecordCount = 0 Then Throw New InvalidOperationException(table & " holds no document " & docEntry)
                Dim doc = VisualBiz.DocumentBuild(key.FormType, cancelInvoice, New TaxDocumentRecords(sets(0)), New TaxDocumentRecords(sets(1)),
                                                  New TaxDocumentRecords(sets(2)), New TaxDocumentRecords(sets(3)), True)
                doc.DocNum = documentCode
                If usePaymentDate Then
                    sets.Add(Globals.RunQuery("TaxBizPaymentDateGet", docEntry, CStr(CInt(sapDocType))))
                    Dim paid = CDate(sets(4).Fields.Item("PaymentDate").Value)
                    If paid.Year > 2000 Then doc.DocDate = paid
                End If
                Return doc
            Finally
                sets.ForEach(AddressOf Globals.ReleaseObject)
            End Try
        End Function

    End Class

End Namespace
