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

        ''' <summary>returnObject: the AuditTransactionModel of the document.</summary>
        Public Shared Function AuditDocument(companyCode As String, documentCode As String, docType As DocumentType, client As AvaTaxClient) As FunctionResult
            Throw New NotImplementedException("TaxBiz.AuditDocument: comes with the reconcile issue")
        End Function

        Public Shared Function AdjustTransaction(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, recalculate As Boolean, commit As String, cancelInvoice As Boolean, usePaymentDate As Boolean, client As AvaTaxClient) As FunctionResult
            Throw New NotImplementedException("TaxBiz.AdjustTransaction: comes with the reconcile issue")
        End Function

        ''' <summary>returnObject: a text telling what was done.</summary>
        Public Shared Function ReconcileDocument(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, addTaxToUdf As Boolean, commit As String, usePaymentDate As Boolean, client As AvaTaxClient) As FunctionResult
            Throw New NotImplementedException("TaxBiz.ReconcileDocument: comes with the reconcile issue")
        End Function

        Public Shared Function CommitTransaction(docEntry As Integer, sapDocType As SAPbobsCOM.BoObjectTypes, documentCode As String, cancelInvoice As Boolean, client As AvaTaxClient) As FunctionResult
            Throw New NotImplementedException("TaxBiz.CommitTransaction: comes with the reconcile issue")
        End Function

    End Class

End Namespace
