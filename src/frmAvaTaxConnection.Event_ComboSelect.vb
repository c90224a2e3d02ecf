''' <summary>
''' Connection form: combo selections.
''' </summary>
Partial Public Class frmAvaTaxConnection

    Private Shared Sub Event_ComboSelect(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Throw New NotImplementedException("frmAvaTaxConnection.Event_ComboSelect: comes with the connection issue")
    End Sub

End Class
