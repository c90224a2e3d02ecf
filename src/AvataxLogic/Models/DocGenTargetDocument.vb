' One target document of the document wizard, as DocGenDocumentBuilder plans it from one or more base documents:
' header, lines, freight and user fields, and the base documents whose outcome it is. The standard run adds it
' through the DI API (DocGenWizard); the service-layer run can post the same plan.
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class DocGenTargetDocument
        ''' <summary>Object type of the document to add; with IsDraft a draft of that type.</summary>
        Public Property ObjectType As SAPbobsCOM.BoObjectTypes
        Public Property IsDraft As Boolean
        Public Property ReserveInvoice As Boolean
        Public Property CardCode As String = ""
        ''' <summary>"" leaves the business partner's default (ship-to) or nothing (reference).</summary>
        Public Property NumAtCard As String = ""
        Public Property ShipToCode As String = ""
        Public Property DocCurrency As String = ""
        Public Property Comments As String = ""
        ''' <summary>0 leaves the kind's default series.</summary>
        Public Property Series As Integer
        ''' <summary>Posting date, document date and due date.</summary>
        Public Property DocDate As Date
        Public Property TaxDate As Date
        Public Property DocDueDate As Date
        ''' <summary>Header user fields ("U_…") and their values.</summary>
        Public Property UserFields As New Dictionary(Of String, Object)
        Public Property Lines As New List(Of DocGenTargetLine)
        Public Property Expenses As New List(Of DocGenTargetExpense)
        ''' <summary>The base documents merged into this document, in the order of their lines.</summary>
        Public Property Sources As New List(Of DocGenBaseDocModel)
    End Class

End Namespace
