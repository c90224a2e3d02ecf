' One base document that the document wizard copies to a target document, and the outcome of that copy.
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class DocGenBaseDocModel
        ''' <summary>Row of the document in the wizard's selection grid.</summary>
        Public Property Row As Integer
        Public Property BaseDocEntry As Integer
        ''' <summary>Object type of the base document (oDrafts, 112, for a draft).</summary>
        Public Property DocType As SAPbobsCOM.BoObjectTypes
        Public Property ProcessSucceed As Boolean
        Public Property ProcessMessage As String = ""
        Public Property ProcessPostMessage As String = ""
        Public Property TargetDocEntry As Integer
        Public Property TargetDocNo As Integer
    End Class

End Namespace
