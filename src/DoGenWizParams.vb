''' <summary>
''' The document wizard's search filters, read from its form and turned into the base-document query by QueryData.
''' </summary>
Public Class DoGenWizParams
    ''' <summary>Selected customers as a quoted, comma-separated SQL list, or "".</summary>
    Public Property CardCode As String
    Public Property UseBaseDraft As Boolean
    Public Property IncludeSalesQuotations As Boolean
    Public Property IncludeSalesOrders As Boolean
    Public Property IncludeDeliveries As Boolean
    Public Property IncludeReturns As Boolean
    Public Property IncludeARInvoices As Boolean
    Public Property IncludePrinted As Boolean
    Public Property IncludeWithAvataxTaxCode As Boolean
    Public Property TargetDocument As String

    ''' <summary>Date filters; Nothing (Date.MinValue) means no filter.</summary>
    Public Property PostingFrom As Date
    Public Property PostingTo As Date
    Public Property DeliveryFrom As Date
    Public Property DeliveryTo As Date
    ''' <summary>Day of month; 0 means no filter.</summary>
    Public Property PostingDoM As Integer
    Public Property DeliveryDoM As Integer

    ''' <summary>Field ranges: field name, from, to and " NOT " or "".</summary>
    Public Property Field1 As String
    Public Property Field2 As String
    Public Property Field3 As String
    Public Property Field4 As String
    Public Property Field5 As String
    Public Property From1 As String
    Public Property From2 As String
    Public Property From3 As String
    Public Property From4 As String
    Public Property From5 As String
    Public Property To1 As String
    Public Property To2 As String
    Public Property To3 As String
    Public Property To4 As String
    Public Property To5 As String
    Public Property Not1 As String
    Public Property Not2 As String
    Public Property Not3 As String
    Public Property Not4 As String
    Public Property Not5 As String

    Public Property ConsBy1 As String
    Public Property ConsBy2 As String
    Public Property ConsBy3 As String
    Public Property ConsBy4 As String

    Public Property SortField1 As String
    Public Property SortField2 As String
    Public Property SortField3 As String
    Public Property SortMethod1 As String
    Public Property SortMethod2 As String
    Public Property SortMethod3 As String

    ''' <summary>The selection grid's table that receives the query's rows.</summary>
    Public Property DT As SAPbouiCOM.DataTable
End Class
