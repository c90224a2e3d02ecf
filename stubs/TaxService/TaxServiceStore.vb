' Tax-service replacement: the local JSON store that holds the service's state between runs.
Imports System.IO
Imports Newtonsoft.Json

Namespace Avalara.AvaTax.RestClient

    Public Class StoreAccount
        Public Property accountId As Integer
        Public Property licenseKey As String
        Public Property userName As String
        Public Property password As String
    End Class

    ''' <summary>
    ''' The store file: path from the environment variable TAXSERVICE_STORE, else
    ''' "taxservice-store.json" beside this dll. The Shared Add* methods seed it.
    ''' </summary>
    Public Class TaxServiceStore
        Public Property accounts As New List(Of StoreAccount)
        Public Property companies As New List(Of CompanyModel)
        Public Property transactions As New List(Of TransactionModel)
        Public Property customers As New List(Of CustomerModel)
        Public Property certificates As New List(Of CertificateModel)
        Public Property requests As New List(Of CertExpressInvitationModel)

        Public Shared ReadOnly Property FilePath As String
            Get
                Dim p = Environment.GetEnvironmentVariable("TAXSERVICE_STORE")
                If String.IsNullOrEmpty(p) Then
                    p = Path.Combine(Path.GetDirectoryName(GetType(TaxServiceStore).Assembly.Location), "taxservice-store.json")
                End If
                Return p
            End Get
        End Property

        Public Shared Function Load() As TaxServiceStore
            If Not File.Exists(FilePath) Then Return New TaxServiceStore
            Return If(JsonConvert.DeserializeObject(Of TaxServiceStore)(File.ReadAllText(FilePath)), New TaxServiceStore)
        End Function

        Public Sub Save()
            File.WriteAllText(FilePath, JsonConvert.SerializeObject(Me, Formatting.Indented))
        End Sub

        ''' <summary>Adds the account, or replaces the one with the same id.</summary>
        Public Shared Sub AddAccount(accountId As Integer, licenseKey As String, Optional userName As String = Nothing, Optional password As String = Nothing)
            Dim store = Load()
            store.accounts.RemoveAll(Function(a) a.accountId = accountId)
            store.accounts.Add(New StoreAccount With {.accountId = accountId, .licenseKey = licenseKey, .userName = userName, .password = password})
            store.Save()
        End Sub

        ''' <summary>Adds a company to the account and returns its new id.</summary>
        Public Shared Function AddCompany(accountId As Integer, companyCode As String, name As String) As Integer
            Dim store = Load()
            Dim id = If(store.companies.Count = 0, 1, store.companies.Max(Function(c) c.id) + 1)
            store.companies.Add(New CompanyModel With {.id = id, .accountId = accountId, .companyCode = companyCode, .name = name})
            store.Save()
            Return id
        End Function
    End Class

End Namespace
