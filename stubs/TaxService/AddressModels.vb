' Tax-service replacement: the models of address resolution (the address asked for and the service's answer).
Namespace Avalara.AvaTax.RestClient

    ''' <summary>An address to resolve.</summary>
    Public Class AddressValidationInfo
        Public Property line1 As String
        Public Property city As String
        Public Property region As String
        Public Property postalCode As String
        Public Property country As String
    End Class

    ''' <summary>The answer: the address as asked and the address as the service placed it.</summary>
    Public Class AddressResolutionModel
        Public Property address As AddressValidationInfo
        Public Property validatedAddresses As List(Of ValidatedAddressInfo)
    End Class

End Namespace
