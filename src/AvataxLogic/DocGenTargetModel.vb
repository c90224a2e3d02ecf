' The target document that the document wizard creates from the base documents: type, series, dates.
Imports Valrabex.AvataxLogic.Models.Enums

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenTargetModel
        Public Property TargetDoc As SAPbobsCOM.BoObjectTypes
        ''' <summary>An A/R reserve invoice (TargetDoc is then oInvoices).</summary>
        Public Property IsReserveInvoice As Boolean
        Public Property IsDraft As Boolean
        Public Property Series As Integer
        Public Property DocumentDate As Date
        Public Property PostingDate As Date
        Public Property DocDueDate As Date
        Public Property PostingDateMode As DocDateModeType
        Public Property DocDueDateMode As DocDueDateModeType
    End Class

End Namespace
