' Prepares exemption-certificate data for the tax service.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic.Ecm

    Public Class EcmData

        ''' <summary>
        ''' Sets the customer's exposure zones to the service's zones of the states of its ship-to addresses (expzon)
        ''' and/or its bill-to addresses (expzonbt) in the ERP. A state that no zone covers fails the customer;
        ''' a customer without such addresses gets no zones. returnObject: the customer.
        ''' </summary>
        Public Shared Function CustomerModelSetExposureZones(exposureZones As List(Of ExposureZoneModel), customer As CustomerModel, expzon As Boolean, expzonbt As Boolean) As FunctionResult
            Dim result As New FunctionResult
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                If exposureZones Is Nothing Then
                    result.SetFailed("The service's exposure zones could not be read")
                    Return result
                End If
                Dim zones As New List(Of ExposureZoneModel)
                rs = Globals.RunQuery("EcmBpAddressStatesGet", customer.customerCode)
                While Not rs.EoF
                    Dim adresType = rs.Fields.Item("AdresType").Value.ToString.Trim
                    Dim state = rs.Fields.Item("State").Value.ToString.Trim
                    Dim country = rs.Fields.Item("Country").Value.ToString.Trim
                    If (adresType = "S" AndAlso expzon) OrElse (adresType = "B" AndAlso expzonbt) Then
                        Dim zone = exposureZones.FirstOrDefault(Function(z) String.Equals(z.region, state, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                    (country = "" OrElse String.Equals(z.country, country, StringComparison.OrdinalIgnoreCase)))
                        If zone Is Nothing Then
                            result.SetFailed("No exposure zone for the " & If(adresType = "S", "ship-to", "bill-to") & " state " & state & " " & country)
                            Return result
                        End If
                        If Not zones.Any(Function(z) z.id = zone.id) Then zones.Add(zone)
                    End If
                    rs.MoveNext()
                End While
                customer.exposureZones = zones
                result.SetSucceed(customer)
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "EcmData.CustomerModelSetExposureZones", False)
                result.SetFailed(ex)
            Finally
                Globals.ReleaseObject(rs)
            End Try
            Return result
        End Function

    End Class

End Namespace
