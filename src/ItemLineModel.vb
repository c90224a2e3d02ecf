''' <summary>
''' Holds one item line's data as six read-write properties, each reading and writing its own
''' private backing field with no validation or conversion. SendItemCode is stored separately from
''' ItemCode, so setting one never changes the other. Values that are never set keep their type
''' defaults: Nothing for the four strings, 0 for Price and False for TaxLiable.
''' </summary>
Public Class ItemLineModel
    Private _ItemCode As String
    Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property

    Private _SendItemCode As String
    Property SendItemCode() As String
        Get
            Return _SendItemCode
        End Get
        Set(ByVal value As String)
            _SendItemCode = value
        End Set
    End Property

    Private _Description As String
    Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Private _TaxCode As String
    Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property

    Private _Price As Double
    Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal value As Double)
            _Price = value
        End Set
    End Property

    Private _TaxLiable As Boolean
    Property TaxLiable() As Boolean
        Get
            Return _TaxLiable
        End Get
        Set(ByVal value As Boolean)
            _TaxLiable = value
        End Set
    End Property

End Class
