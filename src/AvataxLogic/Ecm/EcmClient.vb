' Exemption-certificate calls to the tax service: customers, certificates, exposure zones, exempt reasons, cover letters, requests.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic.Ecm

    ''' <summary>
    ''' Each call builds the service client from the saved connection (AvataxCommon.AvataxClientGet) and works on
    ''' the company of the settings (AvataxSettings.CompanyId). A refused or failed call comes back as a failed
    ''' result with the service's message.
    ''' </summary>
    Public Class EcmClient

        Private Shared Function CallService(name As String, work As Func(Of AvaTaxClient, Object)) As FunctionResult
            Dim result As New FunctionResult
            Try
                Dim clientResult = AvataxCommon.AvataxClientGet()
                If Not clientResult.succeed Then
                    result.SetFailed(clientResult.error)
                    Return result
                End If
                result.SetSucceed(work(CType(clientResult.returnObject, AvaTaxClient)))
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "EcmClient." & name, False)
                result.SetFailed(ex)
            End Try
            Return result
        End Function

        ''' <summary>returnObject: List(Of CustomerModel) of one page (pages count from 1).</summary>
        Public Shared Function CustomersFind(perPage As Integer, pageNumber As Integer) As FunctionResult
            Return CallService("CustomersFind", Function(c) c.QueryCustomers(AvataxSettings.CompanyId, perPage, (pageNumber - 1) * perPage).value)
        End Function

        ''' <summary>Adds the customer, or updates it when the service already holds its code. returnObject: the stored customer.</summary>
        Public Shared Function CustomerAdd(customer As CustomerModel) As FunctionResult
            Return CallService("CustomerAdd", Function(c)
                                                  Try
                                                      Return c.CreateCustomers(AvataxSettings.CompanyId, New List(Of CustomerModel) From {customer})(0)
                                                  Catch ex As AvaTaxError When ex.Message.StartsWith("DuplicateEntry")
                                                      Return c.UpdateCustomer(AvataxSettings.CompanyId, customer.customerCode, customer)
                                                  End Try
                                              End Function)
        End Function

        Public Shared Function CustomerDelete(customerCode As String) As FunctionResult
            Return CallService("CustomerDelete", Function(c) c.DeleteCustomer(AvataxSettings.CompanyId, customerCode))
        End Function

        ''' <summary>returnObject: List(Of CertificateModel). The service returns each certificate with its customers, zone and reasons, whatever include names.</summary>
        Public Shared Function CertificatesGetAll(include As String) As FunctionResult
            Return CallService("CertificatesGetAll", Function(c) c.QueryCertificates(AvataxSettings.CompanyId).value)
        End Function

        ''' <summary>returnObject: List(Of CertificateModel) that name the customer.</summary>
        Public Shared Function CertificatesForCustomerGet(customerCode As String, include As String) As FunctionResult
            Return CallService("CertificatesForCustomerGet", Function(c) c.ListCertificatesForCustomer(AvataxSettings.CompanyId, customerCode).value)
        End Function

        ''' <summary>returnObject: FileResult (the certificate as PDF).</summary>
        Public Shared Function DownloadCertificateImage(certificateId As Integer) As FunctionResult
            Return CallService("DownloadCertificateImage", Function(c) c.DownloadCertificateImage(AvataxSettings.CompanyId, certificateId))
        End Function

        ''' <summary>returnObject: List(Of ExposureZoneModel).</summary>
        Public Shared Function ExposureZonesGetAll() As FunctionResult
            Return CallService("ExposureZonesGetAll", Function(c) c.ListExposureZones().value)
        End Function

        ''' <summary>returnObject: List(Of ExemptionReasonModel).</summary>
        Public Shared Function ExemptReasonsGetAll() As FunctionResult
            Return CallService("ExemptReasonsGetAll", Function(c) c.ListExemptReasons().value)
        End Function

        ''' <summary>returnObject: List(Of CoverLetterModel).</summary>
        Public Shared Function CoverLettersGetAll() As FunctionResult
            Return CallService("CoverLettersGetAll", Function(c) c.ListCoverLetters().value)
        End Function

        ''' <summary>returnObject: List(Of CertExpressInvitationModel).</summary>
        Public Shared Function RequestsGetAll() As FunctionResult
            Return CallService("RequestsGetAll", Function(c) c.ListCertExpressInvitations(AvataxSettings.CompanyId).value)
        End Function

        ''' <summary>returnObject: List(Of CertExpressInvitationModel), the stored requests.</summary>
        Public Shared Function InvitationRequestSend(customerCode As String, invitations As List(Of CreateCertExpressInvitationModel)) As FunctionResult
            Return CallService("InvitationRequestSend", Function(c) c.CreateCertExpressInvitation(AvataxSettings.CompanyId, customerCode, invitations))
        End Function

    End Class

End Namespace
