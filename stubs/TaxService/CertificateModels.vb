' Tax-service replacement: the certificate catalogues (exposure zones, exempt reasons, cover letters) read from ecm-catalogues.json.
Imports System.IO
Imports Newtonsoft.Json

Namespace Avalara.AvaTax.RestClient

    ''' <summary>The catalogue file "ecm-catalogues.json" beside this dll.</summary>
    Public Class EcmCatalogues
        Public Property exposureZones As New List(Of ExposureZoneModel)
        Public Property exemptReasons As New List(Of ExemptionReasonModel)
        Public Property coverLetters As New List(Of CoverLetterModel)

        Public Shared Function Load() As EcmCatalogues
            Dim p = Path.Combine(Path.GetDirectoryName(GetType(EcmCatalogues).Assembly.Location), "ecm-catalogues.json")
            Return JsonConvert.DeserializeObject(Of EcmCatalogues)(File.ReadAllText(p))
        End Function
    End Class

End Namespace
