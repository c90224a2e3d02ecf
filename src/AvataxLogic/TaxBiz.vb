' Tax-service work on the ERP's sales documents: calculate, audit, adjust, reconcile, commit; and address resolution.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.AvataxLogic.Models
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class TaxBiz

        Public Shared Function CalculateForDocument(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean) As FunctionResult
            Throw New NotImplementedException("TaxBiz.CalculateForDocument: comes with the tax calculation issue")
        End Function

        ''' <summary>returnObject: the address as the tax service resolved it.</summary>
        Public Shared Function ResolveAddress(req As AvataxAddressRequestModel, client As AvaTaxClient) As FunctionResult
            Throw New NotImplementedException("TaxBiz.ResolveAddress: comes with the address validation issue")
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
