' Restores the document-generation wizard's saved settings from the current user's registry into
' row 0 of the form's "dt" data table. It also routes SAP Business One UI item events to one
' handler per event type. The registry load turns the consolidation UDF combos on or off from
' stored "Y" flags, then refreshes target series and due date mode once every value is written. A
' close request is cancelled while the "dt" flag column holds anything but 2. Option Compare Text
' makes the string equality tests here ignore case.
Option Compare Text

Imports SAPbouiCOM
Imports System.Data
Imports Rentevio.Core
Imports Rentevio.Atx.AvataxObjects
Imports SAPbobsCOM
Imports Rentevio.Atx.AvataxBiz

Partial Public Class frmAvataxDocGenWiz

    ''' <summary>
    ''' Copies each stored setting into the data table column of the same or similar name. When the
    ''' key is absent it returns at once, so the form keeps whatever values it already had.
    ''' </summary>
    Private Sub WinRegLoadStep1()
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            Dim oForm As SAPbouiCOM.Form
            Dim oDataTable As SAPbouiCOM.DataTable

            'Search: Software\Rentevio\Avatax
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Rentevio\Avatax", True)
            ' The key is opened writable, though this method only reads it.
            If key Is Nothing Then
                'Exit if the Main key is not found it means there is no Registry
                Exit Sub
            End If

            ' The form is found by its fixed UID rather than by a parameter, so this only works
            ' while that wizard form is open. If it is not, Item throws and the catch closes the
            ' key.
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            oDataTable = oForm.DataSources.DataTables.Item("dt")

            oDataTable.SetValue("consudf", 0, key.GetValue("ConsolidateUdf"))
            ' A missing ConsolidateUdf value (the store may drop an empty one) reads as "".
            If key.GetValue("ConsolidateUdf", "").ToString.Trim.ToUpper = "Y" Then
                ' The first UDF combo pair is enabled only for "Y" after trimming, so " y " also
                ' enables it; "N", blank or a missing value disables it.
                oForm.Items.Item("cmbBaseUdf").Enabled = True
                oForm.Items.Item("cmbTarFre").Enabled = True
            Else
                oForm.Items.Item("cmbBaseUdf").Enabled = False
                oForm.Items.Item("cmbTarFre").Enabled = False
            End If
            oDataTable.SetValue("baseudf", 0, key.GetValue("ConsolidateUdf_BaseUdf"))
            oDataTable.SetValue("tarfreight", 0, key.GetValue("ConsolidateUdf_TargetFreight"))

            oDataTable.SetValue("consudf2", 0, key.GetValue("ConsolidateUdf2"))
            ' Same rule for the second consolidation set, driven by the separate ConsolidateUdf2
            ' value and its own pair of combos.
            If key.GetValue("ConsolidateUdf2", "").ToString.Trim.ToUpper = "Y" Then
                oForm.Items.Item("cmbBasUdf2").Enabled = True
                oForm.Items.Item("cmbTarFre2").Enabled = True
            Else
                oForm.Items.Item("cmbBasUdf2").Enabled = False
                oForm.Items.Item("cmbTarFre2").Enabled = False
            End If
            oDataTable.SetValue("baseudf2", 0, key.GetValue("ConsolidateUdf_BaseUdf2"))
            oDataTable.SetValue("tarfreight2", 0, key.GetValue("ConsolidateUdf_TargetFreight2"))

            ' The remaining values are copied without checks; column and value names differ only
            ' in case for most entries (for example "chkSQ" and "ChkSQ").
            oDataTable.SetValue("delmode", 0, key.GetValue("DueDateMode"))
            oDataTable.SetValue("consbp", 0, key.GetValue("ConsolidateBP"))
            oDataTable.SetValue("consdef", 0, key.GetValue("ConsolidateDefault"))
            oDataTable.SetValue("consst", 0, key.GetValue("ConsolidateShipTo"))
            oDataTable.SetValue("consnac", 0, key.GetValue("ConsolidateNumAtCard"))
            oDataTable.SetValue("tardoc", 0, key.GetValue("TargetDocument"))

            oDataTable.SetValue("chkSQ", 0, key.GetValue("ChkSQ"))
            oDataTable.SetValue("chkSO", 0, key.GetValue("ChkSO"))
            oDataTable.SetValue("chkDLV", 0, key.GetValue("ChkDLV"))
            oDataTable.SetValue("chkARI", 0, key.GetValue("ChkARI"))

            'New Registry Fields
            oDataTable.SetValue("chkDRAFT", 0, key.GetValue("chkDRAFT"))
            oDataTable.SetValue("chkPrinted", 0, key.GetValue("ChkPrinted"))
            oDataTable.SetValue("chkTaxCode", 0, key.GetValue("ChkTaxCode"))
            oDataTable.SetValue("chkCloBas", 0, key.GetValue("chkCloBas"))
            oDataTable.SetValue("chkKeepDrf", 0, key.GetValue("chkKeepDrf"))
            oDataTable.SetValue("chkUpdUDF", 0, key.GetValue("ChkUpdUDF"))
            oDataTable.SetValue("chkCpAvF", 0, key.GetValue("chkCpAvF"))
            oDataTable.SetValue("posDFrom", 0, key.GetValue("PosDFrom"))
            oDataTable.SetValue("posDTo", 0, key.GetValue("PosDTo"))
            oDataTable.SetValue("delDFrom", 0, key.GetValue("DelDFrom"))
            oDataTable.SetValue("posdom", 0, key.GetValue("posdom"))
            oDataTable.SetValue("deldom", 0, key.GetValue("deldom"))


            oDataTable.SetValue("consby1", 0, key.GetValue("ConsBy1"))
            oDataTable.SetValue("consby2", 0, key.GetValue("ConsBy2"))
            oDataTable.SetValue("consby3", 0, key.GetValue("ConsBy3"))
            oDataTable.SetValue("consby4", 0, key.GetValue("ConsBy4"))
            oDataTable.SetValue("noconsblank", 0, key.GetValue("noconsblank"))

            oDataTable.SetValue("sort1", 0, key.GetValue("Sort1"))
            oDataTable.SetValue("sort2", 0, key.GetValue("Sort2"))
            oDataTable.SetValue("sort3", 0, key.GetValue("Sort3"))
            oDataTable.SetValue("selSrt1", 0, key.GetValue("SelSrt1"))
            oDataTable.SetValue("selSrt2", 0, key.GetValue("SelSrt2"))
            oDataTable.SetValue("selSrt3", 0, key.GetValue("SelSrt3"))

            oDataTable.SetValue("chkNot1", 0, key.GetValue("ChkNot1"))
            oDataTable.SetValue("chkNot2", 0, key.GetValue("ChkNot2"))
            oDataTable.SetValue("chkNot3", 0, key.GetValue("ChkNot3"))
            oDataTable.SetValue("chkNot4", 0, key.GetValue("ChkNot4"))
            oDataTable.SetValue("chkNot5", 0, key.GetValue("ChkNot5"))
            oDataTable.SetValue("field1", 0, key.GetValue("Field1"))
            oDataTable.SetValue("field2", 0, key.GetValue("Field2"))
            oDataTable.SetValue("field3", 0, key.GetValue("Field3"))
            oDataTable.SetValue("field4", 0, key.GetValue("Field4"))
            oDataTable.SetValue("field5", 0, key.GetValue("Field5"))
            oDataTable.SetValue("from1", 0, key.GetValue("From1"))
            oDataTable.SetValue("from2", 0, key.GetValue("From2"))
            oDataTable.SetValue("from3", 0, key.GetValue("From3"))
            oDataTable.SetValue("from4", 0, key.GetValue("From4"))
            oDataTable.SetValue("from5", 0, key.GetValue("From5"))
            oDataTable.SetValue("to1", 0, key.GetValue("To1"))
            oDataTable.SetValue("to2", 0, key.GetValue("To2"))
            oDataTable.SetValue("to3", 0, key.GetValue("To3"))
            oDataTable.SetValue("to4", 0, key.GetValue("To4"))
            oDataTable.SetValue("to5", 0, key.GetValue("To5"))

            ' A failed read closes the key in the catch below.
            key.Close()

            ' These two calls run only after a full, successful load. A missing key or any
            ' exception above skips both.
            LoadTargetDocSeries()

            SetDueDateMode()

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' The key may still be open when an exception occurs, so it is closed here as well as
            ' on the normal path.
            If key IsNot Nothing Then key.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on pVal.EventType to the matching handler, passing BubbleEvent by reference so a
    ''' handler can cancel the UI action. Event types not listed fall through and are ignored.
    ''' Exceptions are logged and swallowed, so BubbleEvent keeps whatever value was set before the
    ''' failure.
    ''' </summary>
    Public Sub Main_Events(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try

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
            ' The check applies only in the before-action phase, the one phase where setting
            ' BubbleEvent to False can stop the close. A flag of 2 lets the form close; any other
            ' value, such as 0 or 1, cancels the close and shows the error message.
            If pVal.BeforeAction AndAlso SBO_Application.Forms.Item(FormUID).DataSources.DataTables.Item("dt").GetValue("flag", 0) <> 2 Then
                BubbleEvent = False
                AvataxCommonBiz.SetStatusBarMessage("Form cannot be closed while processing. Stop the process or wait until it finish.", "error", "Event_FormClose", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as one row of "dtParaSet" has Sel equal to "Y", or "y" under text
    ''' comparison. An empty table, or no selected row, returns False. An exception during the scan
    ''' is logged and also yields False. No return type is declared, so the result is an Object
    ''' holding a Boolean.
    ''' </summary>
    Private Function AreParametersSelected(oForm As SAPbouiCOM.Form)
        Dim oDataSet As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")

        Dim oParameterSetDataTable As SAPbouiCOM.DataTable = Nothing
        ' Both data table lookups sit outside the Try, so a missing "dt" or "dtParaSet" table
        ' throws to the caller instead of returning False.
        oParameterSetDataTable = oForm.DataSources.DataTables.Item("dtParaSet")
        Try
            For row = 0 To oParameterSetDataTable.Rows.Count - 1
                If oParameterSetDataTable.GetValue("Sel", row) = "Y" Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
        Return False
    End Function

End Class
