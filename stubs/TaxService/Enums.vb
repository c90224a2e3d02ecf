' Tax-service replacement: the enumerations the add-on uses.
Namespace Avalara.AvaTax.RestClient

    Public Enum AvaTaxEnvironment
        Sandbox
        Production
    End Enum

    Public Enum DocumentType
        SalesInvoice
        ReturnInvoice
    End Enum

    Public Enum DocumentStatus
        Saved
        Committed
        Cancelled
        Adjusted
    End Enum

    Public Enum JurisdictionType
        Country
        State
        County
        City
        Special
    End Enum

    Public Enum CertificateRequestDeliveryMethod
        Email
        Fax
        Download
    End Enum

End Namespace
