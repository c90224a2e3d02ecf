' Maps an AvaTax RestClient JurisdictionType to a user-defined field name, with one fixed name
' each for City, Country, County, Special and State.
Imports Avalara.AvaTax.RestClient

Public Class AvataxJuriType

    Function GetMyUdf(ByVal pType As JurisdictionType) As String
        Select Case pType
            Case JurisdictionType.City
                Return "U_taxcty"

            Case JurisdictionType.Country
                Return "U_taxctr"

            Case JurisdictionType.County
                Return "U_taxcou"

            Case JurisdictionType.Special
                Return "U_taxspc"

            Case JurisdictionType.State
                Return "U_taxsta"

            ' Any other jurisdiction type yields an empty string rather than an error.
            Case Else
                Return ""
        End Select
    End Function
End Class
