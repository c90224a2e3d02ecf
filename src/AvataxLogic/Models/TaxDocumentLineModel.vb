' One line of a sales document sent to the tax service (an item or service line, or a freight row).
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class TaxDocumentLineModel
        ''' <summary>The line number sent: "1", "2"… for document lines, "F1", "F2"… for freight rows.</summary>
        Public Property Number As String
        Public Property IsFreight As Boolean
        ''' <summary>The record of the line in the form's lines (or freight) data source.</summary>
        Public Property Index As Integer
        ''' <summary>The ERP's item code (the freight's expense code for a freight row).</summary>
        Public Property ItemCode As String = ""
        ''' <summary>The item code sent: the item's field that the settings name.</summary>
        Public Property ServiceItemCode As String = ""
        Public Property Description As String = ""
        Public Property Quantity As Decimal
        Public Property Amount As Decimal
        Public Property TaxCode As String = ""
    End Class

End Namespace
