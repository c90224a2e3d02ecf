''' <summary>
''' Connection form: combo selections.
''' </summary>
Partial Public Class frmAvaTaxConnection

    ''' <summary>
    ''' After a company is chosen in cmbCmpCod (bound to U_comcode), its service id goes with it.
    ''' </summary>
    Private Shared Sub Event_ComboSelect(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction OrElse pVal.ItemUID <> "cmbCmpCod" Then Exit Sub
        SetCompanyId(SBO_Application.Forms.Item(FormUID))
    End Sub

    ''' <summary>
    ''' The service id of the company that cmbCmpCod shows, chosen by the user or preselected by LoadCompanies, shown
    ''' in the entry's description "name (id)", goes to U_comid of the settings record, so both are saved together.
    ''' </summary>
    Private Shared Sub SetCompanyId(oForm As SAPbouiCOM.Form)
        Dim selected = CType(oForm.Items.Item("cmbCmpCod").Specific, SAPbouiCOM.ComboBox).Selected
        If selected Is Nothing Then Exit Sub
        Dim id = Text.RegularExpressions.Regex.Match(selected.Description, "\((\d+)\)$").Groups(1).Value
        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_comid", 0, id)
    End Sub

End Class
