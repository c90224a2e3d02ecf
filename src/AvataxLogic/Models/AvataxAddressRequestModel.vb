' An address to be resolved by the tax service (one business-partner address of the bulk validator).
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class AvataxAddressRequestModel
        Public Property Line1 As String
        Public Property City As String
        Public Property Region As String
        Public Property PostalCode As String
        Public Property Country As String
    End Class

End Namespace
