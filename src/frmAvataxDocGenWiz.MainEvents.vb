Option Compare Text

Imports SAPbouiCOM
Imports System.Data
Imports Rentevio.Core
Imports Rentevio.Atx.AvataxObjects
Imports SAPbobsCOM
Imports Rentevio.Atx.AvataxBiz

Partial Public Class frmAvataxDocGenWiz

    ''' <summary>
    ''' Copies the options saved under the current user's registry into row 0 of the "dt" table,
    ''' then refreshes the series and due date mode from them.
    ''' </summary>
    Private Sub WinRegLoadStep1()
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            Dim oForm As SAPbouiCOM.Form
            Dim oParaSetMatrix As SAPbouiCOM.Matrix
            Dim oDataTat As SAPbouiCOM.DataTable

            'Search: Software\Rentevio\Avatax
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Rentevio\Avatax", True)
            ' Without the key no options were ever saved, and the form keeps its defaults.
            If key Is Nothing Then
                'Exit if the Main key is not found it means there is no Registry
                Exit Sub
            End If

            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            oDataTat = oForm.DataSources.DataTables.Item("dt")

            oDataTat.SetValue("consudf", 0, key.GetValue("ConsolidateUdf"))
            ' A missing ConsolidateUdf value (the store may drop an empty one) reads as "".
            If key.GetValue("ConsolidateUdf", "").ToString.Trim.ToUpper = "Y" Then
                ' The base and target freight combos take input only while consolidation by this
                ' UDF is on.
                oForm.Items.Item("cmbBaseUdf").Enabled = True
                oForm.Items.Item("cmbTarFre").Enabled = True
            Else
                oForm.Items.Item("cmbBaseUdf").Enabled = False
                oForm.Items.Item("cmbTarFre").Enabled = False
            End If
            oDataTat.SetValue("baseudf", 0, key.GetValue("ConsolidateUdf_BaseUdf"))
            oDataTat.SetValue("tarfreight", 0, key.GetValue("ConsolidateUdf_TargetFreight"))

            oDataTat.SetValue("consudf2", 0, key.GetValue("ConsolidateUdf2"))
            If key.GetValue("ConsolidateUdf2", "").ToString.Trim.ToUpper = "Y" Then
                ' Same rule as the first UDF, for the second base/target pair.
                oForm.Items.Item("cmbBasUdf2").Enabled = True
                oForm.Items.Item("cmbTarFre2").Enabled = True
            Else
                oForm.Items.Item("cmbBasUdf2").Enabled = False
                oForm.Items.Item("cmbTarFre2").Enabled = False
            End If
            oDataTat.SetValue("baseudf2", 0, key.GetValue("ConsolidateUdf_BaseUdf2"))
            oDataTat.SetValue("tarfreight2", 0, key.GetValue("ConsolidateUdf_TargetFreight2"))

            oDataTat.SetValue("delmode", 0, key.GetValue("DueDateMode"))
            oDataTat.SetValue("consbp", 0, key.GetValue("ConsolidateBP"))
            oDataTat.SetValue("consdef", 0, key.GetValue("ConsolidateDefault"))
            oDataTat.SetValue("consst", 0, key.GetValue("ConsolidateShipTo"))
            oDataTat.SetValue("consnac", 0, key.GetValue("ConsolidateNumAtCard"))
            oDataTat.SetValue("tardoc", 0, key.GetValue("TargetDocument"))

            oDataTat.SetValue("chkSQ", 0, key.GetValue("ChkSQ"))
            oDataTat.SetValue("chkSO", 0, key.GetValue("ChkSO"))
            oDataTat.SetValue("chkDLV", 0, key.GetValue("ChkDLV"))
            oDataTat.SetValue("chkARI", 0, key.GetValue("ChkARI"))

            'New Registry Fields
            oDataTat.SetValue("chkDRAFT", 0, key.GetValue("chkDRAFT"))
            oDataTat.SetValue("chkPrinted", 0, key.GetValue("ChkPrinted"))
            oDataTat.SetValue("chkTaxCode", 0, key.GetValue("ChkTaxCode"))
            oDataTat.SetValue("chkCloBas", 0, key.GetValue("chkCloBas"))
            oDataTat.SetValue("chkKeepDrf", 0, key.GetValue("chkKeepDrf"))
            oDataTat.SetValue("chkUpdUDF", 0, key.GetValue("ChkUpdUDF"))
            oDataTat.SetValue("chkCpAvF", 0, key.GetValue("chkCpAvF"))
            oDataTat.SetValue("posDFrom", 0, key.GetValue("PosDFrom"))
            oDataTat.SetValue("posDTo", 0, key.GetValue("PosDTo"))
            oDataTat.SetValue("delDFrom", 0, key.GetValue("DelDFrom"))
            oDataTat.SetValue("posdom", 0, key.GetValue("posdom"))
            oDataTat.SetValue("deldom", 0, key.GetValue("deldom"))


            oDataTat.SetValue("consby1", 0, key.GetValue("ConsBy1"))
            oDataTat.SetValue("consby2", 0, key.GetValue("ConsBy2"))
            oDataTat.SetValue("consby3", 0, key.GetValue("ConsBy3"))
            oDataTat.SetValue("consby4", 0, key.GetValue("ConsBy4"))
            oDataTat.SetValue("noconsblank", 0, key.GetValue("noconsblank"))

            oDataTat.SetValue("sort1", 0, key.GetValue("Sort1"))
            oDataTat.SetValue("sort2", 0, key.GetValue("Sort2"))
            oDataTat.SetValue("sort3", 0, key.GetValue("Sort3"))
            oDataTat.SetValue("selSrt1", 0, key.GetValue("SelSrt1"))
            oDataTat.SetValue("selSrt2", 0, key.GetValue("SelSrt2"))
            oDataTat.SetValue("selSrt3", 0, key.GetValue("SelSrt3"))

            oDataTat.SetValue("chkNot1", 0, key.GetValue("ChkNot1"))
            oDataTat.SetValue("chkNot2", 0, key.GetValue("ChkNot2"))
            oDataTat.SetValue("chkNot3", 0, key.GetValue("ChkNot3"))
            oDataTat.SetValue("chkNot4", 0, key.GetValue("ChkNot4"))
            oDataTat.SetValue("chkNot5", 0, key.GetValue("ChkNot5"))
            oDataTat.SetValue("field1", 0, key.GetValue("Field1"))
            oDataTat.SetValue("field2", 0, key.GetValue("Field2"))
            oDataTat.SetValue("field3", 0, key.GetValue("Field3"))
            oDataTat.SetValue("field4", 0, key.GetValue("Field4"))
            oDataTat.SetValue("field5", 0, key.GetValue("Field5"))
            oDataTat.SetValue("from1", 0, key.GetValue("From1"))
            oDataTat.SetValue("from2", 0, key.GetValue("From2"))
            oDataTat.SetValue("from3", 0, key.GetValue("From3"))
            oDataTat.SetValue("from4", 0, key.GetValue("From4"))
            oDataTat.SetValue("from5", 0, key.GetValue("From5"))
            oDataTat.SetValue("to1", 0, key.GetValue("To1"))
            oDataTat.SetValue("to2", 0, key.GetValue("To2"))
            oDataTat.SetValue("to3", 0, key.GetValue("To3"))
            oDataTat.SetValue("to4", 0, key.GetValue("To4"))
            oDataTat.SetValue("to5", 0, key.GetValue("To5"))

            ' A failed read closes the key in the catch below.
            key.Close()

            ' These run only after every saved option is in the table, and are skipped when any
            ' read above fails.
            LoadTargetDocSeries()

            SetDueDateMode()

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            If key IsNot Nothing Then key.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Routes each item event to its handler. Exceptions are logged and not rethrown, so
    ''' BubbleEvent keeps whatever the handler had set.
    ''' </summary>
    Public Sub Main_Events(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try

            Dim A As Integer = 0
            ''-------------------------Validate Event ----------------------------
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Event_Validate(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    Event_FormClose(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Event_MatrixLinkPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Event_ComboSelect(FormUID, pVal, BubbleEvent)
            End Select

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Sub Event_FormClose(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            ' Closing is cancelled in the before-action pass whenever the "flag" cell holds
            ' anything other than 2, so the form cannot be closed mid-run.
            If pVal.BeforeAction AndAlso SBO_Application.Forms.Item(FormUID).DataSources.DataTables.Item("dt").GetValue("flag", 0) <> 2 Then
                BubbleEvent = False
                AvataxCommonBiz.SetStatusBarMessage("Form cannot be closed while processing. Stop the process or wait until it finish.", "error", "Event_FormClose", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as one parameter-set row has Sel = "Y".
    ''' </summary>
    Private Function AreParametersSelected(oForm As SAPbouiCOM.Form)
        Dim oParaSetMatrix As SAPbouiCOM.Matrix
        Dim oDataSet As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")

        Dim oParameterSetDataTable As SAPbouiCOM.DataTable = Nothing
        oParameterSetDataTable = oForm.DataSources.DataTables.Item("dtParaSet")
        Try
            For A = 0 To oParameterSetDataTable.Rows.Count - 1
                ' Option Compare Text makes this comparison case-insensitive, so "y" also counts
                ' as selected.
                If oParameterSetDataTable.GetValue("Sel", A) = "Y" Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
        ' An empty parameter table, or a failure while reading it, gives False.
        Return False
    End Function

End Class
