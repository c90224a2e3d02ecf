''' <summary>
''' Sales document types by their ERP object code (the value ComboData.LoadDocumentSeries looks the series up by).
''' </summary>
Public Enum DocumentTypeEnum
    SalesInvoice = 13
    ReturnCreditMemo = 14
    Delivery = 15
    [Return] = 16
    SalesOrder = 17
End Enum
