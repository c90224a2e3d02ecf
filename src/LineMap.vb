''' <summary>
''' Links an AvaTax line number to a SAP line's number, its SAP tax amount and its item, service or
''' expense type.
''' </summary>
Public Class LineMap
    Public Enum LineType
        Item = 0
        Service = 1
        Expense = 2
    End Enum

    Public Property AvataxLineNo() As Integer
    Public Property SapTax() As Decimal
    Public Property SapLineNo() As Integer
    Public Property Type() As LineType
End Class
