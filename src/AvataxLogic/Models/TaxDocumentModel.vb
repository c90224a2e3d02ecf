' A sales document as the tax calculation reads it (header, customer, addresses and the lines sent).
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class TaxDocumentModel
        ''' <summary>The document's form type (133 A/R invoice, 179 credit memo, 65300 down payment, …).</summary>
        Public Property FormType As String
        Public Property DocEntry As Integer
        Public Property DocNum As String
        Public Property DocDate As Date
        Public Property CardCode As String
        ''' <summary>The customer code sent: the business partner's field that the settings name.</summary>
        Public Property CustomerCode As String
        Public Property ShipToCode As String
        Public Property ShipTo As AvataxAddressRequestModel
        Public Property ShipFrom As AvataxAddressRequestModel
        Public Property EntityUseCode As String = ""
        Public Property ExemptionNo As String = ""
        Public Property Currency As String = ""
        ''' <summary>Credit memos, returns and return requests.</summary>
        Public Property IsReturn As Boolean
        ''' <summary>A cancellation document.</summary>
        Public Property IsCancel As Boolean
        Public Property Lines As New List(Of TaxDocumentLineModel)

        ''' <summary>-1 when the amounts go to the service negated (returns, cancellations; a cancelled return is +1).</summary>
        Public ReadOnly Property Sign As Integer
            Get
                Return If(IsReturn, -1, 1) * If(IsCancel, -1, 1)
            End Get
        End Property
    End Class

End Namespace
