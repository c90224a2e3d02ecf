''' <summary>
''' Plain string properties for one address (street, block, zip code, city, county, country, state)
''' plus CardCode and Address, with no logic.
''' </summary>
Public Class BPAddressVO

    Public Property Address As String
    Public Property CardCode As String
    Public Property Street As String
    Public Property Block As String
    Public Property ZipCode As String
    Public Property City As String
    Public Property County As String
    Public Property Country As String
    Public Property State As String

End Class
