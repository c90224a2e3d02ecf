' Shows a shared choose-from-list dialog that lists CflData entries in a grid and hands the rows
' the user picks back to the caller. Load either re-shows an already open form or builds a new one
' from XML. When it builds one, it stores the callback and selection mode in shared fields, then
' formats the grid, makes the form modal and fills the data table. Format reads gSelectionMode, so
' the mode must be stored before it runs. Pressing btnChoose runs SetToCaller, which copies the
' selected rows into new CflData objects, calls the stored callback, clears the modal state and
' closes the form.
Option Compare Text

Public Class frmCfl

#Region "DECLARATIONS"

    ''' <summary>
    ''' Load and the other methods find the form by this UID after the XML is loaded, so the XML
    ''' must create a form with this UID.
    ''' </summary>
    Const formid As String = "VALRABEX_ATX_CFL"
    ''' <summary>
    ''' Holds state for the one open dialog; a later Load that only re-shows an existing form does
    ''' not replace these values.
    ''' </summary>
    Private Shared gCallback As CflData.SetCflResult
    Private Shared gSelectionMode As SelectionMode

    Enum SelectionMode
        [Single]
        Multiple
    End Enum

#End Region

#Region "EVENTS"

    Public Shared Sub Load(ByVal title As String, ByVal selectionMode As SelectionMode, ByVal data As List(Of CflData), ByVal callBack As CflData.SetCflResult)
        Try
            ' When no form with this UID is open, the lookup fails and the Catch branch creates
            ' the form; otherwise title, data and callback from this call are not applied.
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formid)
            oForm.Visible = True
        Catch
            Try
                GlobalFunctions.LoadXmlObject("VALRABEX_Avatax_Cfl")
                Dim frm As SAPbouiCOM.Form
                Try
                    frm = HandleSAPB1.SBO_Application.Forms.Item(formid)
                    frm.Title = title
                    ' Stored before Format runs because Format reads gSelectionMode to set the
                    ' grid's selection mode.
                    gCallback = callBack
                    gSelectionMode = selectionMode
                    Format()
                    GlobalObjects.SetModal(formid)
                    LoadData(data)
                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                    ' Leaving here means the new form is never made visible.
                    Exit Sub
                End Try
                frm.Visible = True
            Catch ex As Exception
                Logger.Ex(ex, "", True)
            End Try
        End Try
    End Sub

    Private Shared Sub Format()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oGrid As SAPbouiCOM.Grid
        Try

            oForm = HandleSAPB1.SBO_Application.Forms.Item(formid)
            oGrid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            oForm.Freeze(True)

            ' Every column is read-only, so the grid is used only for picking rows.
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next

            Select Case gSelectionMode
                Case SelectionMode.Single
                    oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
                Case SelectionMode.Multiple
                    ' ms_Auto lets the user select several rows, which SetToCaller then returns
                    ' together.
                    oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            End Select


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    Public Shared Sub ItemEvent(ByVal formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
        bubbleEvent = True
        Try
            Select Case itemEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    EventItemPressed(formUID, itemEvent, bubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Closing without choosing only clears the modal state; the callback is not
                    ' called.
                    GlobalObjects.ClearModal()
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub EventItemPressed(ByVal formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
        bubbleEvent = True
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formUID)
            Select Case itemEvent.ItemUID
                Case "btnChoose"
                    ' Acts only on the after-action event, so the choice is processed once per
                    ' press.
                    If itemEvent.BeforeAction Then Exit Sub
                    SetToCaller()
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region

#Region "METHODS"

    Private Shared Sub LoadData(ByVal data As List(Of CflData))
        Dim script As New Text.StringBuilder
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formid)
            oForm.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            ' Clears earlier rows. The data table from the XML must already define the "#", "id",
            ' "name" and "desc" columns.
            dt.Rows.Clear()

            Dim row As Integer = 0
            For Each entry As CflData In data
                dt.Rows.Add(1)
                ' "#" shows a 1-based position: the third entry goes in row 2 and shows 3.
                dt.SetValue("#", row, row + 1)
                dt.SetValue("id", row, entry.Id)
                dt.SetValue("name", row, entry.Name)
                dt.SetValue("desc", row, entry.Desc)
                row += 1
            Next

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    Private Shared Sub SetToCaller()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oGrid As SAPbouiCOM.Grid
        Dim dataRowIndex As Integer
        Dim selectedEntries As New List(Of CflData)

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formid)
            oForm.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            oGrid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)

            For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                Dim entry As New CflData
                ' Maps each selected grid row to its data table row, so the values still match
                ' after sorting. With ot_RowOrder, picking row 3 and then row 1 returns the
                ' entries in order 1, 3.
                dataRowIndex = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                entry.Id = dt.GetValue("id", dataRowIndex)
                entry.Name = dt.GetValue("name", dataRowIndex)
                entry.Desc = dt.GetValue("desc", dataRowIndex)
                selectedEntries.Add(entry)
            Next

            ' Gets an empty list when no row is selected.
            gCallback(selectedEntries)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Runs on every path, so the form closes and the modal state clears even if the
            ' callback throws.
            oForm.Freeze(False)
            GlobalObjects.ClearModal()
            oForm.Close()
        End Try
    End Sub

#End Region

End Class
