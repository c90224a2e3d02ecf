' The document wizard's options for one service-layer run (the standard run's options) and the base documents it copies.
Imports Valrabex.AvataxLogic.Models

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenProcessModelServiceLayer
        Inherits DocGenProcessModel

        ''' <summary>The wizard form and its selection grid's table.</summary>
        Public Property form As SAPbouiCOM.Form
        Public Property dt As SAPbouiCOM.DataTable
        ''' <summary>The base documents by their object name; the standard run's models go in MyBase.BaseDocs.</summary>
        Public Shadows Property BaseDocs As New List(Of DocGenBaseDocModelServiceLayer)
    End Class

End Namespace
