' Constructing an instance creates an Initialize object and immediately starts the add-on.
Imports Valrabex
Imports Avalara.AvaTax.RestClient

Public Class AvaTax

    Public Sub New()
        Dim ini As New Initialize()
        ini.StartAddon()
    End Sub
End Class
