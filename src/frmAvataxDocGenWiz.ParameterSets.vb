' Saves and restores the document generation wizard's settings as named parameter sets and
' prepares the wizard's option buttons and grids. SaveParameterSet reads row 0 of the form's "dt"
' data table, normalises each cell through GetValue and writes it to a VALRABEX_DGWPARAM record
' through the company's general service. LoadParametersSet binds and groups the mode option
' buttons and attaches the "dtParaSet" table to the parameter-set grid. PrepareBackSelDisplay
' clears the selection grid after the user confirms, and Process passes control to one of two
' processing routines depending on a setting. Option Compare Text makes string comparisons in this
' file, such as the empty-name check, ignore case.
Option Compare Text

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Avatax.HandleSAPB1
Imports Valrabex.Common
Imports Valrabex.AvataxLogic
Imports System.Drawing

Imports System.Text



Partial Public Class frmAvataxDocGenWiz

#Region "Save Parameters"
    ''' <summary>
    ''' Creates or updates one parameter-set record from row 0 of the "dt" table. The set name
    ''' decides which: a match updates the stored record and no match adds a new one. Returns True
    ''' after a successful Add or Update, and False when the name is blank or when any step throws,
    ''' in which case the exception is logged.
    ''' </summary>
    Private Function SaveParameterSet() As Boolean
        Dim oRecordSet As Recordset = Nothing
        Dim Code, sqlStr, strNewName As String
        Dim oGeneralService As SAPbobsCOM.GeneralService = Nothing
        Dim oGeneralData As SAPbobsCOM.GeneralData = Nothing
        Dim dParams As New Dictionary(Of String, Object)

        Try
            Dim dt As SAPbouiCOM.DataTable = SBO_Application.Forms.Item("VALRABEX_ATX_DGW").DataSources.DataTables.Item("dt")
            oRecordSet = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The name is trimmed before the check, so a name made only of spaces becomes "" and
            ' is rejected like an empty one.
            strNewName = dt.GetValue("setname", 0).ToString.Trim
            If strNewName = "" Then
                AvataxCommonBiz.SetStatusBarMessage("The parameters set name cannot be empty. Please complete a set name.", "error", "ValidateTargetDocParams", False, False)
                Return False
            End If


            ' Single quotes are doubled before the name goes into the SQL text from the resource,
            ' so a name such as Q1's run is sent as Q1''s run.
            sqlStr = String.Format(GlobalObjects.DbRes.GetString("DgwParametersGetCodeByName"), strNewName.Replace("'", "''"))

            oRecordSet.DoQuery(sqlStr)
            Dim IsAdding As Boolean
            ' The set is matched by name, not by code. If a loaded set is saved under a new name,
            ' a new record is added and the old one stays. The first field of the first row is
            ' taken as the code.
            If oRecordSet.RecordCount > 0 Then
                IsAdding = False
                Code = oRecordSet.Fields.Item(0).Value
            Else
                IsAdding = True
                ' For a new set the code is taken from the first field of this resource query's
                ' result.
                sqlStr = GlobalObjects.DbRes.GetString("AvataxCommonBiz57")

                oRecordSet.DoQuery(sqlStr)
                Code = oRecordSet.Fields.Item(0).Value
            End If


            'master data
            oGeneralService = GlobalObjects.oCompany.GetCompanyService().GetGeneralService("VALRABEX_DGWPARAM")
            oGeneralData = oGeneralService.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)
            ' For an update the stored record is loaded first, so the Update call below works on
            ' that record. Any property not assigned below keeps its stored value.
            If IsAdding = False Then
                Dim oGeneralParams As GeneralDataParams = oGeneralService.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralDataParams)
                oGeneralParams.SetProperty("Code", Code)
                oGeneralData = oGeneralService.GetByParams(oGeneralParams)
            End If
            ' Code is set on both paths. For an update it is the same value that was used to load
            ' the record.
            oGeneralData.SetProperty("Code", Code)
            ' Every cell passes through GetValue, so a cell that returns Nothing is stored as an
            ' empty string instead of failing the assignment.
            oGeneralData.SetProperty("U_SetName", GetValue(dt.GetValue("setname", 0)))
            oGeneralData.SetProperty("U_SetDescription", GetValue(dt.GetValue("setdesc", 0)))

            'Delivery Options
            oGeneralData.SetProperty("U_BaseSalesQuotation", GetValue(dt.GetValue("chkSQ", 0)))
            oGeneralData.SetProperty("U_BaseSalesOrder", GetValue(dt.GetValue("chkSO", 0)))
            oGeneralData.SetProperty("U_BaseDelivery", GetValue(dt.GetValue("chkDLV", 0)))
            oGeneralData.SetProperty("U_BaseDraft", GetValue(dt.GetValue("chkDRAFT", 0)))
            'Posting date function
            oGeneralData.SetProperty("U_PostingDateFrom", GetValue(dt.GetValue("posDFrom", 0)))
            oGeneralData.SetProperty("U_PostingDateTo", GetValue(dt.GetValue("posDTo", 0)))
            'Delivery date function 
            oGeneralData.SetProperty("U_DeliveryDateFrom", GetValue(dt.GetValue("delDFrom", 0)))
            oGeneralData.SetProperty("U_DeliveryDateTo", GetValue(dt.GetValue("delDTo", 0)))
            oGeneralData.SetProperty("U_DeliveryDoM", GetValue(dt.GetValue("deldom", 0)))
            oGeneralData.SetProperty("U_PostingDoM", GetValue(dt.GetValue("posdom", 0)))
            oGeneralData.SetProperty("U_BasePrinted", GetValue(dt.GetValue("chkPrinted", 0)))
            oGeneralData.SetProperty("U_BaseAvaTaxCode", GetValue(dt.GetValue("chkTaxCode", 0)))
            'Target Document Properties
            oGeneralData.SetProperty("U_TargetTargetDoc", GetValue(dt.GetValue("tardoc", 0)))
            oGeneralData.SetProperty("U_TargetPostDate", GetValue(dt.GetValue("postdate", 0)))
            oGeneralData.SetProperty("U_TrgtDelDueDtMde", GetValue(dt.GetValue("delmode", 0)))
            oGeneralData.SetProperty("U_TrgtDelDDateVal", GetValue(dt.GetValue("deldate", 0)))
            oGeneralData.SetProperty("U_TargetDocDate", GetValue(dt.GetValue("docdate", 0)))
            oGeneralData.SetProperty("U_TargetSeries", GetValue(dt.GetValue("series", 0)))
            'Other Settings
            oGeneralData.SetProperty("U_CreateDraftDoc", GetValue(dt.GetValue("draft", 0)))
            oGeneralData.SetProperty("U_UseBsDocPstDate", GetValue(dt.GetValue("postdat", 0)))
            oGeneralData.SetProperty("U_AddCptToTrgtDoc", GetValue(dt.GetValue("chkAddCapt", 0)))
            oGeneralData.SetProperty("U_ChkQtyZe", GetValue(dt.GetValue("chkQtyZe", 0)))
            oGeneralData.SetProperty("U_CloBaseDoc", GetValue(dt.GetValue("chkCloBas", 0)))
            oGeneralData.SetProperty("U_CopyAvFf", GetValue(dt.GetValue("chkCpAvF", 0)))
            oGeneralData.SetProperty("U_UpdFrghtsTax", GetValue(dt.GetValue("chkUpdUDF", 0)))
            oGeneralData.SetProperty("U_CopyBaseUDF", GetValue(dt.GetValue("consudf", 0)))
            oGeneralData.SetProperty("U_BaseUDF", GetValue(dt.GetValue("baseudf", 0)))
            oGeneralData.SetProperty("U_TargetFreight", GetValue(dt.GetValue("tarfreight", 0)))
            oGeneralData.SetProperty("U_CopyBaseUDF2", GetValue(dt.GetValue("consudf2", 0)))
            oGeneralData.SetProperty("U_BaseUDF2", GetValue(dt.GetValue("baseudf2", 0)))
            oGeneralData.SetProperty("U_TargetFreight2", GetValue(dt.GetValue("tarfreight2", 0)))
            oGeneralData.SetProperty("U_BsnssPartnerCns", GetValue(dt.GetValue("consbp", 0)))
            oGeneralData.SetProperty("U_DefaultCons", GetValue(dt.GetValue("consdef", 0)))
            oGeneralData.SetProperty("U_CustomerRefNo", GetValue(dt.GetValue("consnac", 0)))
            oGeneralData.SetProperty("U_ShpToAddrssCns", GetValue(dt.GetValue("consst", 0)))
            oGeneralData.SetProperty("U_ConsField1", GetValue(dt.GetValue("consby1", 0)))
            oGeneralData.SetProperty("U_ConsField2", GetValue(dt.GetValue("consby2", 0)))
            oGeneralData.SetProperty("U_ConsField3", GetValue(dt.GetValue("consby3", 0)))
            oGeneralData.SetProperty("U_ConsField4", GetValue(dt.GetValue("consby4", 0)))
            oGeneralData.SetProperty("U_DontConsBlanks", GetValue(dt.GetValue("noconsblank", 0)))
            oGeneralData.SetProperty("U_SortField1", GetValue(dt.GetValue("sort1", 0)))
            oGeneralData.SetProperty("U_SortField2", GetValue(dt.GetValue("sort2", 0)))
            oGeneralData.SetProperty("U_SortField3", GetValue(dt.GetValue("sort3", 0)))
            ' Only the first character of each sort-order selection is stored, so a selection
            ' starting with "D" is saved as "D". An empty selection makes Substring throw, and the
            ' catch below then returns False without saving.
            oGeneralData.SetProperty("U_SortOrder1", GetValue(dt.GetValue("selSrt1", 0)).Substring(0, 1))
            oGeneralData.SetProperty("U_SortOrder2", GetValue(dt.GetValue("selSrt2", 0)).Substring(0, 1))
            oGeneralData.SetProperty("U_SortOrder3", GetValue(dt.GetValue("selSrt3", 0)).Substring(0, 1))
            'filter
            oGeneralData.SetProperty("U_FilterNot1", GetValue(dt.GetValue("chkNot1", 0)))
            oGeneralData.SetProperty("U_FilterNot2", GetValue(dt.GetValue("chkNot2", 0)))
            oGeneralData.SetProperty("U_FilterNot3", GetValue(dt.GetValue("chkNot3", 0)))
            oGeneralData.SetProperty("U_FilterNot4", GetValue(dt.GetValue("chkNot4", 0)))
            oGeneralData.SetProperty("U_FilterNot5", GetValue(dt.GetValue("chkNot5", 0)))
            oGeneralData.SetProperty("U_FiltrFldName1", GetValue(dt.GetValue("field1", 0)))
            oGeneralData.SetProperty("U_FiltrFldName2", GetValue(dt.GetValue("field2", 0)))
            oGeneralData.SetProperty("U_FiltrFldName3", GetValue(dt.GetValue("field3", 0)))
            oGeneralData.SetProperty("U_FiltrFldName4", GetValue(dt.GetValue("field4", 0)))
            oGeneralData.SetProperty("U_FiltrFldName5", GetValue(dt.GetValue("field5", 0)))
            oGeneralData.SetProperty("U_FilterFrom1", GetValue(dt.GetValue("from1", 0)))
            oGeneralData.SetProperty("U_FilterFrom2", GetValue(dt.GetValue("from2", 0)))
            oGeneralData.SetProperty("U_FilterFrom3", GetValue(dt.GetValue("from3", 0)))
            oGeneralData.SetProperty("U_FilterFrom4", GetValue(dt.GetValue("from4", 0)))
            oGeneralData.SetProperty("U_FilterFrom5", GetValue(dt.GetValue("from5", 0)))
            oGeneralData.SetProperty("U_FilterTo1", GetValue(dt.GetValue("to1", 0)))
            oGeneralData.SetProperty("U_FilterTo2", GetValue(dt.GetValue("to2", 0)))
            oGeneralData.SetProperty("U_FilterTo3", GetValue(dt.GetValue("to3", 0)))
            oGeneralData.SetProperty("U_FilterTo4", GetValue(dt.GetValue("to4", 0)))
            oGeneralData.SetProperty("U_FilterTo5", GetValue(dt.GetValue("to5", 0)))

            ' The choice between Update and Add comes from the name lookup above. Nothing is
            ' written to the database until one of these two calls runs.
            If IsAdding = False Then
                oGeneralService.Update(oGeneralData)
            Else
                oGeneralService.Add(oGeneralData)
            End If
            AvataxCommonBiz.SetStatusBarMessage("Parameter Set Saved Successfully.", "", "ValidateTargetDocParams", False, False)
            Return True
        Catch ex As Exception
            ' Failures from the form, the query or the general service all end here. The
            ' status-bar success message is shown only when Add or Update returns without error.
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function
#End Region

#Region "Help Functions"
    ''' <summary>
    ''' Turns a data-table cell into a String. Nothing becomes "", and any other value is converted
    ''' by Visual Basic's implicit conversion on return.
    ''' </summary>
    Private Function GetValue(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value
    End Function
#End Region

#Region "Backend Parameters UDT Functions"
    ''' <summary>
    ''' Sets up the wizard's mode controls and parameter-set grid. Both new/existing buttons are
    ''' bound to BD_resDS, and the three run-mode buttons are bound to BD_runDS. The defaults are a
    ''' new parameter set and save-and-run. Errors are logged, not raised.
    ''' </summary>
    Private Sub LoadParametersSet()
        Try
            Dim oForm As SAPbouiCOM.Form = SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            Dim rdbNewPara, rdbExecute, rdbSaveRun, rdbSaveEx As SAPbouiCOM.OptionBtn
            Dim dtParaSet As SAPbouiCOM.DataTable
            Dim parGrid As SAPbouiCOM.Grid

            ' Adding a user data source fails when one with the same ID already exists on the
            ' form. The empty catch lets this method run again on the same form and reuse the
            ' existing sources.
            Try
                oForm.DataSources.UserDataSources.Add("BD_resDS", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                oForm.DataSources.UserDataSources.Add("BD_runDS", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            Catch ex As Exception

            End Try
            rdbNewPara = oForm.Items.Item("rdbNewPara").Specific
            ' Each group of option buttons has its own one-character data source, so a choice in
            ' one group does not clear the other's.
            rdbNewPara.DataBind.SetBound(True, "", "BD_resDS")
            oForm.Items.Item("rdbExisPar").Specific.DataBind.SetBound(True, "", "BD_resDS")
            rdbExecute = oForm.Items.Item("rdbExecute").Specific
            rdbExecute.DataBind.SetBound(True, "", "BD_runDS")
            rdbSaveRun = oForm.Items.Item("rdbSaveRun").Specific
            rdbSaveRun.DataBind.SetBound(True, "", "BD_runDS")
            rdbSaveEx = oForm.Items.Item("rdbSaveEx").Specific
            rdbSaveEx.DataBind.SetBound(True, "", "BD_runDS")
            ' Clicking these option buttons does not move the form into update mode, so choosing a
            ' mode does not mark the form as changed.
            oForm.Items.Item("rdbNewPara").AffectsFormMode = False
            oForm.Items.Item("rdbExisPar").AffectsFormMode = False
            oForm.Items.Item("rdbExecute").AffectsFormMode = False
            oForm.Items.Item("rdbSaveRun").AffectsFormMode = False
            oForm.Items.Item("rdbSaveEx").AffectsFormMode = False

            ' rdbSaveEx is grouped through rdbExecute, which is already grouped with rdbSaveRun,
            ' so all three run-mode buttons form one exclusive group.
            rdbNewPara.GroupWith("rdbExisPar")
            rdbExecute.GroupWith("rdbSaveRun")
            rdbSaveEx.GroupWith("rdbExecute")

            dtParaSet = oForm.DataSources.DataTables.Item("dtParaSet") 'Datatable 
            parGrid = oForm.Items.Item("gridParam").Specific
            parGrid.DataTable = dtParaSet

            ' Column 0 becomes a check box for picking a set. The loop starts at 1, so every other
            ' column is read-only. With only one column the loop does not run.
            parGrid.Columns.Item(0).Type = BoGridColumnType.gct_CheckBox
            For i As Integer = 1 To parGrid.Columns.Count - 1
                parGrid.Columns.Item(i).Editable = False
            Next

            ' Selecting the defaults after binding writes them into the bound data sources, so the
            ' first read of either source already holds a choice.
            rdbNewPara.Selected = True
            rdbSaveRun.Selected = True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the rows of the "dtgridSel" table only after the user confirms. It returns True when
    ''' the table was cleared. It returns False when the user picks "No" and, through the function's
    ''' default value, when an exception is logged.
    ''' </summary>
    Private Function PrepareBackSelDisplay() As Boolean
        Try
            Dim dt As SAPbouiCOM.DataTable
            dt = SBO_Application.Forms.Item("VALRABEX_ATX_DGW").DataSources.DataTables.Item("dtgridSel")

            ' MessageBox returns the 1-based index of the pressed button, so 1 means "Yes".
            If SBO_Application.MessageBox("Grid data will be cleared. Continue?", 1, "Yes", "No", "") = 1 Then
                dt.Rows.Clear()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)

        End Try
    End Function
#End Region

#Region "Execute Process documents"
    ''' <summary>
    ''' AvataxSettings.ServiceLayerEnabled alone picks which of the two processing routines runs.
    ''' This method adds no checks of its own before calling it.
    ''' </summary>
    Private Sub Process()
        If AvataxSettings.ServiceLayerEnabled Then
            ProcessServiceLayer()
        Else
            ProcessStandard()
        End If
    End Sub
#End Region

End Class
