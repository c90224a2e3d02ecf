''' <summary>
''' Settings form: what depends on the company's localization.
''' </summary>
Partial Public Class frmAvataxSettings

    Private Sub Localizations()
        Throw New NotImplementedException("frmAvataxSettings.Localizations: comes with the settings issue")
    End Sub

End Class
