' One base document for the document wizard's service-layer run (the document type by its object name, e.g. "oOrders").
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class DocGenBaseDocModelServiceLayer
        ''' <summary>Row of the document in the wizard's selection grid.</summary>
        Public Property Row As Integer
        Public Property BaseDocEntry As Integer
        ''' <summary>"oOrders", "oDeliveryNotes", "oQuotations", "oReturns", "oInvoices" or "oDrafts".</summary>
        Public Property DocType As String
        Public Property ProcessSucceed As Boolean
        Public Property ProcessMessage As String = ""
        Public Property ProcessPostMessage As String = ""
        Public Property TargetDocEntry As Integer
        Public Property TargetDocNo As Integer
    End Class

End Namespace
