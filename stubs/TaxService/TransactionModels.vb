' Tax-service replacement: the models of transactions (the request to create one, its lines and addresses, and the
' per-line, per-jurisdiction and summary results the service answers with), and the stored request of each transaction.
Namespace Avalara.AvaTax.RestClient

    ''' <summary>A transaction to calculate (and, for invoice types, to store as Saved or Committed).</summary>
    Public Class CreateTransactionModel
        ''' <summary>The document's code in the service (for stored types required unique per company and type).</summary>
        Public Property code As String
        Public Property type As DocumentType
        Public Property companyCode As String
        Public Property [date] As Date
        Public Property customerCode As String
        ''' <summary>The customer's entity use code: a customer with one pays no tax.</summary>
        Public Property entityUseCode As String
        ''' <summary>The customer's exemption number: a customer with one pays no tax.</summary>
        Public Property exemptionNo As String
        Public Property commit As Boolean
        Public Property currencyCode As String
        Public Property addresses As AddressesModel
        Public Property lines As List(Of LineItemModel)
    End Class

    Public Class AddressesModel
        Public Property shipFrom As AddressLocationInfo
        Public Property shipTo As AddressLocationInfo
    End Class

    Public Class AddressLocationInfo
        Public Property line1 As String
        Public Property city As String
        Public Property region As String
        Public Property postalCode As String
        Public Property country As String
    End Class

    Public Class LineItemModel
        Public Property number As String
        Public Property quantity As Decimal
        ''' <summary>The line's total amount (negative on returns).</summary>
        Public Property amount As Decimal
        ''' <summary>A code starting with "NT" is not taxable.</summary>
        Public Property taxCode As String
        Public Property itemCode As String
        Public Property description As String
        ''' <summary>An exemption code makes the line exempt.</summary>
        Public Property exemptionCode As String
    End Class

    Public Class TransactionLineModel
        Public Property lineNumber As String
        Public Property itemCode As String
        Public Property taxCode As String
        Public Property quantity As Decimal
        Public Property lineAmount As Decimal
        Public Property exemptAmount As Decimal
        Public Property nonTaxableAmount As Decimal
        Public Property taxableAmount As Decimal
        Public Property tax As Decimal
        Public Property details As List(Of TransactionLineDetailModel)
    End Class

    ''' <summary>One jurisdiction of one line.</summary>
    Public Class TransactionLineDetailModel
        Public Property jurisdictionType As JurisdictionType
        Public Property jurisCode As String
        Public Property jurisName As String
        Public Property country As String
        Public Property region As String
        Public Property rate As Decimal
        Public Property taxableAmount As Decimal
        Public Property nonTaxableAmount As Decimal
        Public Property exemptAmount As Decimal
        Public Property tax As Decimal
        Public Property taxName As String
    End Class

    ''' <summary>One jurisdiction over all lines.</summary>
    Public Class TransactionSummary
        Public Property jurisType As JurisdictionType
        Public Property jurisCode As String
        Public Property jurisName As String
        Public Property country As String
        Public Property region As String
        Public Property rate As Decimal
        Public Property taxable As Decimal
        Public Property nonTaxable As Decimal
        Public Property exemption As Decimal
        Public Property tax As Decimal
        Public Property taxName As String
    End Class

    ' The transaction's customer, addresses, lines and jurisdiction summary (the rest is in Models.vb).
    Partial Public Class TransactionModel
        Public Property customerCode As String
        Public Property entityUseCode As String
        Public Property exemptionNo As String
        Public Property addresses As AddressesModel
        Public Property lines As List(Of TransactionLineModel)
        Public Property summary As List(Of TransactionSummary)
    End Class

    ' The request a stored transaction was created from (the response is in Models.vb).
    Partial Public Class AuditApiCallModel
        Public Property request As CreateTransactionModel
    End Class

    ' The create call of each stored transaction, as first answered (response.id = the transaction's id).
    Partial Public Class TaxServiceStore
        Public Property transactionCalls As New List(Of AuditApiCallModel)
    End Class

End Namespace
