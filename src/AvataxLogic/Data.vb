' Data look-ups of the add-on (user permissions, document tables, sales tax codes).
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

        ''' <summary>The ERP's sales tax codes (code and name, no authorities); returnObject is a List(Of SalesTaxModel).</summary>
        Public Function SalesTaxesCodesGet() As Valrabex.Common.FunctionResult
            Dim result As New Valrabex.Common.FunctionResult
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("DataSalesTaxCodesGet")
                Dim list As New List(Of Models.SalesTaxModel)
                While Not rs.EoF
                    list.Add(New Models.SalesTaxModel With {.Code = rs.Fields.Item("Code").Value.ToString.Trim, .Name = rs.Fields.Item("Name").Value.ToString.Trim})
                    rs.MoveNext()
                End While
                result.SetSucceed(list)
            Catch ex As Exception
                result.SetFailed(ex)
            Finally
                Globals.ReleaseObject(rs)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The ERP's sales tax codes, each with its tax authorities (code, type and type name);
        ''' returnObject is a List(Of SalesTaxModel).
        ''' </summary>
        Public Function SalesTaxesGetAll() As Valrabex.Common.FunctionResult
            Dim result As New Valrabex.Common.FunctionResult
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("DataSalesTaxesGetAll")
                Dim list As New List(Of Models.SalesTaxModel)
                While Not rs.EoF
                    Dim code = rs.Fields.Item("Code").Value.ToString.Trim
                    If list.Count = 0 OrElse list(list.Count - 1).Code <> code Then
                        list.Add(New Models.SalesTaxModel With {.Code = code, .Name = rs.Fields.Item("Name").Value.ToString.Trim})
                    End If
                    Dim staCode = rs.Fields.Item("STACode").Value.ToString.Trim
                    If staCode <> "" Then
                        list(list.Count - 1).STA.Add(New Models.SalesTaxAuthorityModel With {.Code = staCode,
                            .Type = CInt(rs.Fields.Item("STAType").Value), .TypeName = rs.Fields.Item("TypeName").Value.ToString.Trim})
                    End If
                    rs.MoveNext()
                End While
                result.SetSucceed(list)
            Catch ex As Exception
                result.SetFailed(ex)
            Finally
                Globals.ReleaseObject(rs)
            End Try
            Return result
        End Function

        ''' <summary>The names of the business partner properties (OCQG), keyed by their number as text ("1" to "64").</summary>
        Public Function BPPropertiesNamesGet() As Dictionary(Of String, String)
            Dim names As New Dictionary(Of String, String)
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("DataBPPropertiesNamesGet")
                While Not rs.EoF
                    names(rs.Fields.Item("GroupCode").Value.ToString.Trim) = rs.Fields.Item("GroupName").Value.ToString.Trim
                    rs.MoveNext()
                End While
                Return names
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Function

        ''' <summary>Reads the freights (OEXD) into Cache.CachedFreights anew; a failed read is a failed result.</summary>
        Public Function FreightsCacheLoad() As Valrabex.Common.FunctionResult
            Dim result As New Valrabex.Common.FunctionResult
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("DataFreightsGet")
                Cache.CachedFreights.Clear()
                While Not rs.EoF
                    Cache.CachedFreights(rs.Fields.Item("ExpnsCode").Value.ToString.Trim) = New KeyValuePair(Of String, String)(
                        rs.Fields.Item("ExpnsName").Value.ToString.Trim, rs.Fields.Item("TaxCode").Value.ToString.Trim)
                    rs.MoveNext()
                End While
                result.SetSucceed()
            Catch ex As Exception
                result.SetFailed("Loading the freights failed: " & ex.Message)
            Finally
                Globals.ReleaseObject(rs)
            End Try
            Return result
        End Function

    End Module

End Namespace
