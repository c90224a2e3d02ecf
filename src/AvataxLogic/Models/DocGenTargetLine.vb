' One line of a document wizard target document, and the base line it copies (BaseType -1: none).
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class DocGenTargetLine
        Public Property ItemCode As String = ""
        Public Property Quantity As Double
        Public Property Price As Double
        Public Property TaxCode As String = ""
        Public Property WarehouseCode As String = ""
        Public Property BaseType As Integer = -1
        Public Property BaseEntry As Integer
        Public Property BaseLine As Integer
    End Class

End Namespace
