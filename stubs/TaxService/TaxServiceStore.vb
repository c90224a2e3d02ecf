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
    ''' "taxservice-store.json" beside this dll.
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
    End Class

End Namespace
