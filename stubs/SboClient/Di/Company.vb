' Stand-in for the ERP's DI API: the company (a PostgreSQL database), its company service and admin info.
Imports System.Data
Imports Npgsql

Namespace SAPbobsCOM

    Public Class Company

        Private _connected As Boolean
        Private _lastErrorCode As Integer
        Private _lastErrorDescription As String = ""

        Public Property AddonIdentifier As String = ""

        ' A connected DI company on StandInDb.ConnectionString (creates the ERP's tables once per connection string).
        Friend Shared Function StandInConnect() As Company
            StandInDb.EnsureSchema()
            Return New Company With {._connected = True}
        End Function

        Public ReadOnly Property Connected As Boolean
            Get
                Return _connected
            End Get
        End Property

        Public Sub Disconnect()
            _connected = False
        End Sub

        Public ReadOnly Property CompanyDB As String
            Get
                Return New NpgsqlConnectionStringBuilder(StandInDb.ConnectionString).Database
            End Get
        End Property

        ' The logged-in user's code (OUSR."USER_CODE"), used by the add-on's own permission check.
        Public ReadOnly Property UserName As String
            Get
                Return StandInDb.CurrentUser
            End Get
        End Property

        ' The stand-in's release number (compared by the add-on against feature thresholds).
        Public ReadOnly Property Version As Integer
            Get
                Return 1000200
            End Get
        End Property

        Public ReadOnly Property DbServerType As BoDataServerTypes
            Get
                Return BoDataServerTypes.dst_HANADB
            End Get
        End Property

        Public Function GetBusinessObject(kind As BoObjectTypes) As Object
            Select Case kind
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserObjectsMD : Return New UserObjectsMD(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oQuotations, BoObjectTypes.oOrders, BoObjectTypes.oDeliveryNotes, BoObjectTypes.oReturns,
                     BoObjectTypes.oInvoices, BoObjectTypes.oCreditNotes, BoObjectTypes.oDownPayments, BoObjectTypes.oDrafts
                    Return New Documents(Me, kind)
            End Select
            Throw New NotImplementedException("Company.GetBusinessObject: the stand-in has no DI object for " & kind.ToString())
        End Function

        Public ReadOnly Property UserTables As UserTables
            Get
                Return New UserTables(Me)
            End Get
        End Property

        Public Function GetCompanyService() As CompanyService
            Return New CompanyService(Me)
        End Function

        ' The key (DocEntry) of the last object this company added.
        Friend NewObjectKey As String = ""

        Public Function GetNewObjectKey() As String
            Return NewObjectKey
        End Function

        Public Function GetLastErrorCode() As Integer
            Return _lastErrorCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return _lastErrorDescription
        End Function

        ' Records a failed DI call; returns the code for the caller's non-zero result.
        Friend Function Fail(code As Integer, description As String) As Integer
            _lastErrorCode = code
            _lastErrorDescription = description
            Return code
        End Function

        ' Records a failed DI call and returns the exception the call throws.
        Friend Function FailEx(code As Integer, description As String) As Exception
            Fail(code, description)
            Return New System.Runtime.InteropServices.COMException(description, code)
        End Function

    End Class

    ' Company.UserTables: access to the rows of a user table by its name (without "@").
    Public Class UserTables
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Public Function Item(tableName As String) As UserTable
            If StandInDb.Query("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", tableName).Rows.Count = 0 Then
                Throw _company.FailEx(-1101, "User table '" & tableName & "' is not defined (OUTB)")
            End If
            Return New UserTable(_company, tableName)
        End Function
    End Class

    Public Class CompanyService
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' Reads the company's settings from OADM.
        Public Function GetAdminInfo() As AdminInfo
            Dim dt = StandInDb.Query("SELECT ""DecSep"", ""ThousSep"", ""MainCurncy"", ""SysCurrncy"" FROM ""OADM"" LIMIT 1")
            If dt.Rows.Count = 0 Then Throw _company.FailEx(-1102, "OADM holds no company row")
            Dim r = dt.Rows(0)
            Return New AdminInfo With {
                .DecimalSeparator = Text(r(0)), .ThousandsSeparator = Text(r(1)),
                .LocalCurrency = Text(r(2)), .SystemCurrency = Text(r(3))}
        End Function

        ' The general service of a registered user-defined object (OUDO).
        Public Function GetGeneralService(udoCode As String) As GeneralService
            Dim dt = StandInDb.Query("SELECT ""TableName"" FROM ""OUDO"" WHERE ""Code"" = @p0", udoCode)
            If dt.Rows.Count = 0 Then Throw _company.FailEx(-1103, "User-defined object '" & udoCode & "' is not registered (OUDO)")
            Return New GeneralService(_company, udoCode, "@" & CStr(dt.Rows(0)(0)))
        End Function

        Private Shared Function Text(v As Object) As String
            Return If(IsDBNull(v), "", CStr(v))
        End Function
    End Class

    Public Class AdminInfo
        Public Property DecimalSeparator As String
        Public Property ThousandsSeparator As String
        Public Property LocalCurrency As String
        Public Property SystemCurrency As String
    End Class

End Namespace
