' A tax authority of a sales tax code (code, authority type and its name).
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class SalesTaxAuthorityModel
        Public Property Code As String
        Public Property Type As Integer
        Public Property TypeName As String
    End Class

End Namespace
