' Prepares exemption-certificate data for the tax service.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic.Ecm

    Public Class EcmData

        ''' <summary>Attaches the exposure zones that the two flags ask for to the customer model.</summary>
        Public Shared Function CustomerModelSetExposureZones(exposureZones As List(Of ExposureZoneModel), customer As CustomerModel, expzon As Boolean, expzonbt As Boolean) As FunctionResult
            Throw New NotImplementedException("EcmData.CustomerModelSetExposureZones: comes with the exemption certificates issue")
        End Function

    End Class

End Namespace
