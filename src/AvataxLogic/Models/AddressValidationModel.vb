' One business-partner address in the bulk address validator: the request, the service's answer and the outcome.
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class AddressValidationModel
        ''' <summary>Row of the address in the validator's grid.</summary>
        Public Property row As Integer
        Public Property cardCode As String
        Public Property addressCode As String
        ''' <summary>Address type as the grid shows it (AdresType).</summary>
        Public Property addressType As String
        Public Property req As AvataxAddressRequestModel
        ''' <summary>The resolved address as TaxBiz.ResolveAddress returns it (read through .validatedAddresses).</summary>
        Public Property resp As Object
        Public Property validationSucceed As Boolean
        Public Property validationMessage As String
        Public Property updateSucceed As Boolean
        Public Property updateMessage As String
    End Class

End Namespace
