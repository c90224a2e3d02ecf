''' <summary>
''' Carries business-partner address filter values and a SAPbouiCOM DataTable, each exposed through
''' a plain property over a private field. WatchSqlInjection rewrites nine of the string fields in
''' place, doubling every single quote and deleting every equals sign, so O'Hara=1 becomes O''Hara1.
''' It calls Replace on each of those fields directly, so all nine must hold non-Nothing strings
''' before the call, or it throws NullReferenceException. Repeat calls keep doubling quotes, so a
''' second call turns O''Hara into O''''Hara. CardCode, BPtype and activeBP are left unchanged, and
''' Since stays DateTime.MinValue until it is assigned.
''' </summary>
Public Class bulkBpAddressFiltersVO
    Private oDT As SAPbouiCOM.DataTable
    Private oCardCode As String
    Private oAdresType As String
    Private oAddress As String
    Private oStreet As String
    Private oZipCode As String
    Private oCity As String
    Private oState As String
    Private oCountry As String
    Private oTaxCode As String
    Private oSince As DateTime = DateTime.MinValue
    Private oBPtype As String
    Private oBPGroup As String
    Private oActiveBP As String
    Public Sub WatchSqlInjection()
        oAdresType = oAdresType.Replace("'", "''").Replace("=", "")
        oAddress = oAddress.Replace("'", "''").Replace("=", "")
        oStreet = oStreet.Replace("'", "''").Replace("=", "")
        oZipCode = oZipCode.Replace("'", "''").Replace("=", "")
        oCity = oCity.Replace("'", "''").Replace("=", "")
        oState = oState.Replace("'", "''").Replace("=", "")
        oCountry = oCountry.Replace("'", "''").Replace("=", "")
        oTaxCode = oTaxCode.Replace("'", "''").Replace("=", "")
        oBPGroup = oBPGroup.Replace("'", "''").Replace("=", "")
    End Sub
    Public Property DT() As SAPbouiCOM.DataTable
        Get
            Return oDT
        End Get
        Set(value As SAPbouiCOM.DataTable)
            oDT = value
        End Set
    End Property

    Public Property activeBP() As String
        Get
            Return oActiveBP
        End Get
        Set(value As String)
            oActiveBP = value
        End Set
    End Property
    Public Property BPtype() As String
        Get
            Return oBPtype
        End Get
        Set(value As String)
            oBPtype = value
        End Set
    End Property

    Public Property CardCode() As String
        Get
            Return oCardCode
        End Get
        Set(value As String)
            oCardCode = value
        End Set
    End Property

    Public Property AdresType() As String
        Get
            Return oAdresType
        End Get
        Set(value As String)
            oAdresType = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return oAddress
        End Get
        Set(value As String)
            oAddress = value
        End Set
    End Property

    Public Property Street() As String
        Get
            Return oStreet
        End Get
        Set(value As String)
            oStreet = value
        End Set
    End Property

    Public Property ZipCode() As String
        Get
            Return oZipCode
        End Get
        Set(value As String)
            oZipCode = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return oCity
        End Get
        Set(value As String)
            oCity = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return oState
        End Get
        Set(value As String)
            oState = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return oCountry
        End Get
        Set(value As String)
            oCountry = value
        End Set
    End Property

    Public Property TaxCode() As String
        Get
            Return oTaxCode
        End Get
        Set(value As String)
            oTaxCode = value
        End Set
    End Property

    Public Property Since() As DateTime
        Get
            Return oSince
        End Get
        Set(value As DateTime)
            oSince = value
        End Set
    End Property

    Public Property BPGroup() As String
        Get
            Return oBPGroup
        End Get
        Set(value As String)
            oBPGroup = value
        End Set
    End Property
End Class
