' Tax-service replacement: the audit and the adjustment of stored transactions (what the reconcile screen asks for).
Namespace Avalara.AvaTax.RestClient

    Partial Public Class AvaTaxClient

        ''' <summary>The stored transaction as it stands now, with the request it was created from; refuses an unknown one.</summary>
        Public Function AuditTransaction(companyCode As String, transactionCode As String, documentType As DocumentType) As AuditTransactionModel
            Dim store = TaxServiceStore.Load()
            Dim t = TransactionStored(store, companyCode, transactionCode, documentType)
            Dim created = store.transactionCalls.LastOrDefault(Function(c) c.response IsNot Nothing AndAlso c.response.id = t.id)
            Return New AuditTransactionModel With {.original = New AuditApiCallModel With {.request = created?.request, .response = TransactionCopy(t)}}
        End Function

        ''' <summary>
        ''' Recalculates the stored transaction from the new request and puts the result in its place under the same code
        ''' and type (a new version with a new id; Committed when model.commit, else Saved). Refuses an unknown or voided
        ''' transaction; when the new request is refused, the stored one stays as it was.
        ''' </summary>
        Public Function AdjustTransaction(companyCode As String, transactionCode As String, documentType As DocumentType, model As CreateTransactionModel) As TransactionModel
            Dim store = TaxServiceStore.Load()
            Dim old = TransactionStored(store, companyCode, transactionCode, documentType)
            If old.status = DocumentStatus.Cancelled Then Throw New AvaTaxError("CannotModifyVoidedTransaction: Transaction '" & transactionCode & "' is voided")
            store.transactions.Remove(old)
            store.Save()
            model.companyCode = companyCode
            model.code = transactionCode
            model.type = documentType
            Try
                Return CreateTransaction(model)
            Catch
                store = TaxServiceStore.Load()
                store.transactions.Add(old)
                store.Save()
                Throw
            End Try
        End Function

    End Class

End Namespace
