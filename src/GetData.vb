' Reads tax and location data for the add-in from the company database and maps document form
' types to header table names. Each query method gets a Recordset from oCompany, fills a DbRes
' query template with String.Format, runs it, reads only the first row and releases the Recordset
' in Finally. Errors are logged through Logger.Ex and turned into a plain return value instead of
' being rethrown. No state is kept between calls.
Option Compare Text
Imports SAPbobsCOM
Imports SAPbouiCOM
Public Class GetData

    Public Shared Function GetDiscriminateTaxFreightCode(pType As Avalara.AvaTax.RestClient.JurisdictionType) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim JuriType As New AvataxJuriType
        Dim Qry As String
        Try
            rs = CType(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' GetMyUdf turns the jurisdiction type into the value placed in the template's {0}.
            Qry = String.Format(DbRes.GetString("GetData06"), JuriType.GetMyUdf(pType))
            rs.DoQuery(Qry)
            ' No row gives an empty string, while an exception gives Nothing, so a caller can tell
            ' the two cases apart.
            If rs.RecordCount < 1 Then
                Return ""
            Else
                GetDiscriminateTaxFreightCode = rs.Fields.Item("U_Tax").Value.ToString.Trim
                Util_ReleaseObject(rs)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return Nothing
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function
    Public Shared Function GetDefaultShipToAddressCoordinates(pCardCode As String, ByRef Lat As Double, ByRef Lon As Double) As Boolean
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim Qry As String
        Try
            rs = CType(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Nothing becomes empty, and each single quote is doubled so the code stays one quoted
            ' SQL literal; for example O'Neil becomes O''Neil. The same value fills both {0} and
            ' {1}.
            Qry = String.Format(DbRes.GetString("GetData07"), If(pCardCode, "").Replace("'", "''"), If(pCardCode, "").Replace("'", "''"))
            rs.DoQuery(Qry)
            ' No row returns True and leaves Lat and Lon unchanged. A row writes them only when
            ' both values parse and both are nonzero; for example Lat 40.7 with Lon 0 returns
            ' False and keeps the old values.
            If rs.RecordCount > 0 Then
                Dim Lat1 As Double = 0.0, Lon1 As Double = 0.0
                If Double.TryParse(rs.Fields.Item("Lat").Value.ToString, Lat1) = True And
                    Double.TryParse(rs.Fields.Item("Lon").Value.ToString, Lon1) = True Then
                    If Lat1 <> 0.0 And Lon1 <> 0.0 Then
                        Lat = Lat1
                        Lon = Lon1
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function
    Public Shared Function GetShipToAddressCoordinates(pCardCode As String, pShipToCode As String, ByRef Lat As Double, ByRef Lon As Double) As Boolean
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim Qry As String
        Try
            rs = CType(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Unlike pCardCode, pShipToCode is not null-guarded, so Nothing throws here, is
            ' logged, and the method returns False.
            Qry = String.Format(DbRes.GetString("GetData08"), If(pCardCode, "").Replace("'", "''"), pShipToCode.Replace("'", "''"))
            rs.DoQuery(Qry)
            If rs.RecordCount > 0 Then
                Dim Lat1 As Double = 0.0, Lon1 As Double = 0.0
                If Double.TryParse(rs.Fields.Item("Lat").Value.ToString, Lat1) = True And
                    Double.TryParse(rs.Fields.Item("Lon").Value.ToString, Lon1) = True Then
                    If Lat1 <> 0.0 And Lon1 <> 0.0 Then
                        Lat = Lat1
                        Lon = Lon1
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function
    Public Shared Function GetFormDBDataSource(ByVal FormTypeEx As String, ByRef DBDS As String) As Boolean
        Try
            Select Case FormTypeEx
                ' Option Compare Text makes these matches ignore case. A form type not listed
                ' leaves DBDS as it was passed in and still returns True, so True does not mean a
                ' mapping was found.
                Case "133", "60090", "60091" : DBDS = "OINV"
                Case "139" : DBDS = "ORDR"
                Case "140" : DBDS = "ODLN"
                Case "149" : DBDS = "OQUT"
                Case "179" : DBDS = "ORIN"
                Case "180" : DBDS = "ORDN"
                Case "65300" : DBDS = "ODPI"
                Case "234234567" : DBDS = "ORRR"
            End Select
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function
End Class
