' Exemption-certificate calls to the tax service: customers, certificates, exposure zones, exempt reasons, cover letters, requests.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic.Ecm

    Public Class EcmClient

        ''' <summary>returnObject: List(Of CustomerModel) of one page.</summary>
        Public Shared Function CustomersFind(perPage As Integer, pageNumber As Integer) As FunctionResult
            Throw New NotImplementedException("EcmClient.CustomersFind: comes with the exemption certificates issue")
        End Function

        Public Shared Function CustomerAdd(customer As CustomerModel) As FunctionResult
            Throw New NotImplementedException("EcmClient.CustomerAdd: comes with the exemption certificates issue")
        End Function

        Public Shared Function CustomerDelete(customerCode As String) As FunctionResult
            Throw New NotImplementedException("EcmClient.CustomerDelete: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of CertificateModel).</summary>
        Public Shared Function CertificatesGetAll(include As String) As FunctionResult
            Throw New NotImplementedException("EcmClient.CertificatesGetAll: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of CertificateModel).</summary>
        Public Shared Function CertificatesForCustomerGet(customerCode As String, include As String) As FunctionResult
            Throw New NotImplementedException("EcmClient.CertificatesForCustomerGet: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: FileResult.</summary>
        Public Shared Function DownloadCertificateImage(certificateId As Integer) As FunctionResult
            Throw New NotImplementedException("EcmClient.DownloadCertificateImage: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of ExposureZoneModel).</summary>
        Public Shared Function ExposureZonesGetAll() As FunctionResult
            Throw New NotImplementedException("EcmClient.ExposureZonesGetAll: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of ExemptionReasonModel).</summary>
        Public Shared Function ExemptReasonsGetAll() As FunctionResult
            Throw New NotImplementedException("EcmClient.ExemptReasonsGetAll: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of CoverLetterModel).</summary>
        Public Shared Function CoverLettersGetAll() As FunctionResult
            Throw New NotImplementedException("EcmClient.CoverLettersGetAll: comes with the exemption certificates issue")
        End Function

        ''' <summary>returnObject: List(Of CertExpressInvitationModel).</summary>
        Public Shared Function RequestsGetAll() As FunctionResult
            Throw New NotImplementedException("EcmClient.RequestsGetAll: comes with the exemption certificates issue")
        End Function

        Public Shared Function InvitationRequestSend(customerCode As String, invitations As List(Of CreateCertExpressInvitationModel)) As FunctionResult
            Throw New NotImplementedException("EcmClient.InvitationRequestSend: comes with the exemption certificates issue")
        End Function

    End Class

End Namespace
