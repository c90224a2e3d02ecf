' Tax-service replacement: the service client; answers from the local store (TaxServiceStore).
Namespace Avalara.AvaTax.RestClient

    Partial Public Class AvaTaxClient
        Private ReadOnly _appName As String
        Private ReadOnly _appVersion As String
        Private ReadOnly _machineName As String
        Private ReadOnly _environment As AvaTaxEnvironment
        Private _accountId As Integer?
        Private _licenseKey As String
        Private _userName As String
        Private _password As String

        ''' <summary>
        ''' The environment is stored but chooses nothing in this stub, and every call reads the
        ''' local store; the real client uses it to pick the sandbox or production service address.
        ''' </summary>
        Public Sub New(appName As String, appVersion As String, machineName As String, environment As AvaTaxEnvironment)
            _appName = appName
            _appVersion = appVersion
            _machineName = machineName
            _environment = environment
        End Sub

        Public Function WithSecurity(accountId As Integer, licenseKey As String) As AvaTaxClient
            _accountId = accountId
            _licenseKey = licenseKey
            _userName = Nothing
            _password = Nothing
            Return Me
        End Function

        Public Function WithSecurity(username As String, password As String) As AvaTaxClient
            _accountId = Nothing
            _licenseKey = Nothing
            _userName = username
            _password = password
            Return Me
        End Function

        ''' <summary>The store's account that the credentials name, or Nothing when they are refused.</summary>
        Private Function FindAccount(store As TaxServiceStore) As StoreAccount
            If _accountId.HasValue Then
                Return store.accounts.FirstOrDefault(Function(a) a.accountId = _accountId.Value AndAlso a.licenseKey IsNot Nothing AndAlso a.licenseKey = _licenseKey)
            End If
            If _userName IsNot Nothing Then
                Return store.accounts.FirstOrDefault(Function(a) a.userName IsNot Nothing AndAlso a.userName = _userName AndAlso a.password = _password)
            End If
            Return Nothing
        End Function

        Private Function Authenticate(store As TaxServiceStore) As StoreAccount
            Dim account = FindAccount(store)
            If account Is Nothing Then Throw New AvaTaxError("AuthenticationException: Authentication failed")
            Return account
        End Function

        Public Function Ping() As PingResultModel
            Dim account = FindAccount(TaxServiceStore.Load())
            ' The version here is this dll's assembly version; the real ping reports the service's
            ' version.
            Dim result As New PingResultModel With {
                .version = GetType(AvaTaxClient).Assembly.GetName().Version.ToString(),
                .authenticated = account IsNot Nothing,
                .authenticationType = "None"}
            If account IsNot Nothing Then
                result.authenticationType = If(_accountId.HasValue, "AccountIdLicenseKey", "UsernamePassword")
            End If
            Return result
        End Function

        Public Function QueryCompanies() As FetchResult(Of CompanyModel)
            Dim store = TaxServiceStore.Load()
            Dim account = Authenticate(store)
            Dim list = store.companies.Where(Function(c) c.accountId = account.accountId).ToList()
            Return New FetchResult(Of CompanyModel) With {.count = list.Count, .value = list}
        End Function
    End Class

End Namespace
