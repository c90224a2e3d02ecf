' One freight row (additional expense) of a document wizard target document.
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class DocGenTargetExpense
        Public Property ExpenseCode As Integer
        Public Property LineTotal As Double
        Public Property TaxCode As String = ""
    End Class

End Namespace
