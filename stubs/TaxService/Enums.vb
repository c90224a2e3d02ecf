' Tax-service replacement: the enumerations the add-on uses.
Namespace Avalara.AvaTax.RestClient

    Public Enum AvaTaxEnvironment
        Sandbox
        Production
    End Enum

    Public Enum DocumentType
        SalesInvoice
        ReturnInvoice
        ' Estimates: calculated, never stored.
        SalesOrder
        ReturnOrder
    End Enum

    Public Enum DocumentStatus
        Saved
        Committed
        Cancelled
        Adjusted
        ' An estimate's (SalesOrder / ReturnOrder) status.
        Temporary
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
