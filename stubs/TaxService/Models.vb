' Tax-service replacement: the plain data models the service returns and takes.
Namespace Avalara.AvaTax.RestClient

    ''' <summary>
    ''' Unlike the library's FetchResult, which also carries a link to the next page, this stub
    ''' holds only a count and one list of values.
    ''' </summary>
    Public Class FetchResult(Of T)
        Public Property count As Integer
        Public Property value As List(Of T)
    End Class

    Public Class PingResultModel
        Public Property version As String
        Public Property authenticated As Boolean
        Public Property authenticationType As String
    End Class

    Public Class CompanyModel
        Public Property id As Integer
        Public Property accountId As Integer
        Public Property companyCode As String
        Public Property name As String
    End Class

    Public Class TransactionModel
        Public Property id As Long
        Public Property code As String
        Public Property companyId As Integer
        Public Property type As DocumentType
        Public Property [date] As Date
        Public Property status As DocumentStatus
        Public Property totalAmount As Decimal
        Public Property totalDiscount As Decimal
        Public Property totalExempt As Decimal
        Public Property totalTaxable As Decimal
        Public Property totalTax As Decimal
    End Class

    ''' <summary>One recorded call: the transaction the service answered with.</summary>
    Public Class AuditApiCallModel
        Public Property response As TransactionModel
    End Class

    Public Class AuditTransactionModel
        Public Property original As AuditApiCallModel
    End Class

    Public Class ValidatedAddressInfo
        Public Property line1 As String
        Public Property city As String
        Public Property region As String
        Public Property postalCode As String
        Public Property country As String
        Public Property latitude As Decimal?
        Public Property longitude As Decimal?
    End Class

    Public Class CustomerModel
        Public Property id As Integer
        Public Property companyId As Integer
        Public Property customerCode As String
        Public Property name As String
        Public Property contactName As String
        Public Property line1 As String
        Public Property line2 As String
        Public Property city As String
        Public Property region As String
        Public Property postalCode As String
        Public Property country As String
        Public Property phoneNumber As String
        Public Property faxNumber As String
        Public Property emailAddress As String
        Public Property createdDate As Date?
        Public Property modifiedDate As Date?
        Public Property exposureZones As List(Of ExposureZoneModel)
    End Class

    Public Class ExposureZoneModel
        Public Property id As Integer
        Public Property name As String
        Public Property description As String
        Public Property region As String
        Public Property country As String
    End Class

    Public Class ExemptionReasonModel
        Public Property id As Integer
        Public Property name As String
    End Class

    Public Class CertificateModel
        Public Property id As Integer
        Public Property companyId As Integer
        Public Property signedDate As Date
        Public Property expirationDate As Date
        Public Property filename As String
        Public Property valid As Boolean
        Public Property verified As Boolean
        Public Property exemptPercentage As Decimal
        Public Property status As String
        Public Property businessNumberType As String
        Public Property exposureZone As ExposureZoneModel
        Public Property exemptionReason As ExemptionReasonModel
        Public Property validatedExemptionReason As ExemptionReasonModel
        Public Property customers As List(Of CustomerModel)
    End Class

    Public Class CoverLetterModel
        Public Property id As Integer
        Public Property title As String
        Public Property subject As String
        Public Property description As String
        Public Property pageCount As Integer
        Public Property active As Boolean
        Public Property version As Integer
    End Class

    Public Class CreateCertExpressInvitationModel
        Public Property recipient As String
        Public Property coverLetterTitle As String
        Public Property exposureZones As List(Of Integer)
        Public Property exemptReasons As List(Of Integer)
        Public Property deliveryMethod As CertificateRequestDeliveryMethod
    End Class

    Public Class CertExpressInvitationModel
        Public Property id As Integer
        Public Property companyId As Integer
        Public Property recipient As String
        Public Property customer As CustomerModel
        Public Property coverLetter As CoverLetterModel
        Public Property coverLettersOnly As Boolean
        Public Property deliveryMethod As CertificateRequestDeliveryMethod
        Public Property emailStatus As String
        Public Property exposureZones As List(Of ExposureZoneModel)
        Public Property exemptReasons As List(Of ExemptionReasonModel)
    End Class

    ''' <summary>
    ''' The library's FileResult also carries a content type and a file name; this stub keeps only
    ''' the bytes.
    ''' </summary>
    Public Class FileResult
        Public Property Data As Byte()
    End Class

End Namespace
