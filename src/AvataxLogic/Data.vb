' Own library module: data look-ups of the add-on (user permissions, document tables, sales tax codes).
Namespace Global.Valrabex.AvataxLogic

    Public Module Data

        ''' <summary>Named by SapForms' Imports only; nothing in it is used.</summary>
        Public Class DocumentTypes
        End Class

        ''' <summary>
        ''' Whether the company's current user may use <paramref name="permissionId"/>: a superuser
        ''' always, another user with full authorization ("F") in USR3. A failed look-up denies.
        ''' </summary>
        Public Function CheckUserHasPermission(permissionId As String) As Boolean
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("DataUserPermissionGet", Globals.SBOCompany.UserName, permissionId)
                If rs.RecordCount = 0 Then Return False
                Return rs.Fields.Item("SUPERUSER").Value.ToString.Trim = "Y" OrElse rs.Fields.Item("Permission").Value.ToString.Trim = "F"
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "CheckUserHasPermission " & permissionId, False)
                Return False
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Function

        ''' <summary>The header table (main DB data source) of a sales document form type.</summary>
        Public Function SapFormGetMainDatatable(formType As String) As String
            Select Case formType
                Case "133", "60090", "60091" : Return "OINV"
                Case "139" : Return "ORDR"
                Case "140" : Return "ODLN"
                Case "149" : Return "OQUT"
                Case "179" : Return "ORIN"
                Case "180" : Return "ORDN"
                Case "234234567" : Return "ORRR"
                Case "65300" : Return "ODPI"
            End Select
            Throw New ArgumentException("SapFormGetMainDatatable: no sales document form type " & formType)
        End Function

        Public Function SalesTaxesCodesGet() As Valrabex.Common.FunctionResult
            Throw New NotImplementedException("Data.SalesTaxesCodesGet: the ERP's sales tax codes come with the external tax (third party) issue")
        End Function

        Public Function SalesTaxesGetAll() As Valrabex.Common.FunctionResult
            Throw New NotImplementedException("Data.SalesTaxesGetAll: the ERP's sales tax codes and their authorities come with the external tax (third party) issue")
        End Function

        Public Function BPPropertiesNamesGet() As Dictionary(Of String, String)
            Throw New NotImplementedException("Data.BPPropertiesNamesGet: the business partner property names come with the exemption certificates issue")
        End Function

        Public Function FreightsCacheLoad() As Valrabex.Common.FunctionResult
            Throw New NotImplementedException("Data.FreightsCacheLoad: the freight cache comes with the reconcile posting issue")
        End Function

    End Module

End Namespace
