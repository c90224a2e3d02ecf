' The document wizard's options for one run and the base documents it copies (standard mode).
Imports Valrabex.AvataxLogic.Models

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenProcessModel
        Public Property AddCaption As Boolean
        Public Property PreventLinesQtyZero As Boolean
        Public Property UpdateUDFsFromBaseDocs As Boolean
        Public Property CloseBaseDocs As Boolean
        Public Property DeleteDraft As Boolean
        Public Property CopyAvataxFreights As Boolean

        ''' <summary>Optional consolidation: the four fields to group the base documents by.</summary>
        Public Property ConsolidateOptional As Boolean
        Public Property Consby1 As String
        Public Property Consby2 As String
        Public Property Consby3 As String
        Public Property Consby4 As String
        Public Property ConsolidateDefault As Boolean
        Public Property ConsolidateShipTo As Boolean
        Public Property ConsolidateBP As Boolean
        Public Property NoConsBlank As Boolean
        Public Property ConsolidateNumAtCard As Boolean
        Public Property ConsolidateUdfToFreight As Boolean
        Public Property ConsolidateUdfToFreight_UDF As String
        Public Property ConsolidateUdfToFreight_FreightCode As String
        Public Property ConsolidateUdfToFreight2 As Boolean
        Public Property ConsolidateUdfToFreight_UDF2 As String
        Public Property ConsolidateUdfToFreight_FreightCode2 As String

        ''' <summary>Label on the wizard where the run shows its progress.</summary>
        Public Property LabelStatus As SAPbouiCOM.StaticText
        Public Property BaseDocs As New List(Of DocGenBaseDocModel)
    End Class

End Namespace
