' A sales tax code of the ERP with its tax authorities.
Namespace Global.Valrabex.AvataxLogic.Models

    Public Class SalesTaxModel
        Public Property Code As String
        Public Property Name As String
        Public Property STA As New List(Of SalesTaxAuthorityModel)
    End Class

End Namespace
