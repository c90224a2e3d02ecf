' Holds one row of a reconcile list: a SAP document given by object type and DocEntry, its
' document code, a flag for existence in Avatax with a transaction code, a result text and a
' cancel flag. Every property is a plain get/set over its backing field with no checks. Until a
' property is set, Booleans read False, Index and SapDocEntry read 0, and strings read Nothing.
Imports SAPbobsCOM
Public Class ReconcileLineModel
    Private _CancelInvoice As Boolean
    Private _Index As Integer
    Private _SapDocType As BoObjectTypes
    Private _SapDocEntry As Integer
    Private _DocumentCode As String
    Private _SapDocTypeStr As String
    Private _ExistsInAvatax As Boolean
    Private _TransactionCode As String
    Private _Result As String

    Public Property CancelInvoice As Boolean
        Get
            Return _CancelInvoice
        End Get
        Set(value As Boolean)
            _CancelInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Index has no range check, so any integer, including a negative one, is kept.
    ''' </summary>
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property

    Public Property SapDocType As BoObjectTypes
        Get
            Return _SapDocType
        End Get
        Set(value As BoObjectTypes)
            _SapDocType = value
        End Set
    End Property

    Public Property SapDocEntry As Integer
        Get
            Return _SapDocEntry
        End Get
        Set(value As Integer)
            _SapDocEntry = value
        End Set
    End Property

    Public Property DocumentCode As String
        Get
            Return _DocumentCode
        End Get
        Set(value As String)
            _DocumentCode = value
        End Set
    End Property

    ''' <summary>
    ''' SapDocTypeStr is stored on its own and is not derived from SapDocType, so setting one leaves
    ''' the other unchanged.
    ''' </summary>
    Public Property SapDocTypeStr As String
        Get
            Return _SapDocTypeStr
        End Get
        Set(value As String)
            _SapDocTypeStr = value
        End Set
    End Property

    Public Property ExistsInAvatax As Boolean
        Get
            Return _ExistsInAvatax
        End Get
        Set(value As Boolean)
            _ExistsInAvatax = value
        End Set
    End Property

    Public Property TransactionCode As String
        Get
            Return _TransactionCode
        End Get
        Set(value As String)
            _TransactionCode = value
        End Set
    End Property

    Public Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
End Class
