''' <summary>
''' Settings form: what depends on the company's localization.
''' </summary>
Partial Public Class frmAvataxSettings

    ''' <summary>
    ''' Sales tax codes made of tax authorities (jurisdictions) exist only in the US localization; the
    ''' others tax with VAT groups. Outside it, the mode that puts the service's jurisdiction amounts on
    ''' the sales tax code's authorities ("ExternalTax", with cmbSalTax and the cmbExt* combos) is not
    ''' offered.
    ''' </summary>
    Private Sub Localizations()
        Try
            If Valrabex.AvataxLogic.Globals.SapCompanyLocalization = Valrabex.AvataxLogic.Globals.CompanyLocalization.LocUS Then Exit Sub
            Dim oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbMode").Specific
            oCombo.ValidValues.Remove("ExternalTax", SAPbouiCOM.BoSearchKey.psk_ByValue)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
