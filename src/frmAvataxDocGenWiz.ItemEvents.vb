' Handles item events for a multi-pane document generation wizard form in the SAP Business One UI
' API, with pane levels 1 to 7 as the wizard steps. Next and Back presses move the form between
' panes, and each move is wrapped in Freeze so the form redraws only once. Most settings live in
' row 0 of the form's "dt" data table, and the selectable document grid uses "dtgridSel". On the
' confirmation pane the run starts on a separate STA thread or a BackgroundWorker, and the shared
' StaticClass.calculated flag turns any later Finish press into a close prompt. Option Compare
' Text makes every string "=" here case-insensitive, so "y" matches "Y".
Option Compare Text

Imports System.ComponentModel
Imports System.Threading
Imports SAPbobsCOM

Partial Public Class frmAvataxDocGenWiz

#Region "Methods Events Sap ui Application"

    ''' <summary>
    ''' Dispatches on pItemUID. Most buttons act only in the before-action phase and leave with Exit
    ''' Sub right after a pane change, so the Select never falls through into a second transition.
    ''' </summary>
    Private Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            ' Runs before any pane change, so the label shows the pane that was current when the
            ' item was pressed, not the pane being entered.
            SetStepLabel(FormUID, pVal)
            Dim objForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            Dim dt As SAPbouiCOM.DataTable
            Dim row As Integer

            ' This is the Next button. Its caption switches between
            ' "Next >" and "Finish".
            Dim oButtonNext As SAPbouiCOM.Button = CType(objForm.Items.Item("btnNext").Specific, SAPbouiCOM.Button)
            ' Items with no BeforeAction check, such as the select-all, clear-all and
            ' consolidation checkboxes, run in both the before and after phase of the event.
            Select Case pVal.ItemUID
                Case "btnNext"
                    If pVal.BeforeAction = True Then


                        ' The draft rules are applied again on every Next press, so the five
                        ' base-document checkboxes are cleared and disabled before any validation
                        ' reads them.
                        SetBaseCheckDocTypeStatus(FormUID, pVal)


                        Dim oOption As SAPbouiCOM.OptionBtn = CType(objForm.Items.Item("rdbNewPara").Specific, SAPbouiCOM.OptionBtn)

                        ' The caption is reset on each Next press. Only the pane 5/6 branch sets
                        ' it to "Finish".
                        oButtonNext.Caption = "Next >"
                        WinRegWriteSettings()

                        ' PaneLevel is an Integer compared with string literals, which works only
                        ' through implicit conversion. Forward moves are 1→2, 2→3, 4→6 and 5/6→7.
                        ' The pane 3 branch does not set PaneLevel itself.
                        Select Case objForm.PaneLevel
                            Case "1"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 2
                                objForm.Items.Item("btnBack").Enabled = True
                                LoadParametersSet()
                                objForm.Freeze(False)

                                Exit Sub
                            Case "2"

                                ' Leaving pane 2 needs either the new-parameters option or a
                                ' chosen saved set. For example, with the option off and no set
                                ' selected, the error is shown and the form stays on pane 2.
                                If oOption.Selected = False And AreParametersSelected(objForm) = False Then
                                    AvataxCommonBiz.SetStatusBarMessage("You need To Select one parameter Set.", "Error", "ValidateTargetDocParams", False, False)
                                    Exit Sub
                                End If

                                objForm.Freeze(True)
                                PrepareBaseDocDisplay()
                                ' Values come either from the chosen parameter set or, for a new
                                ' set, from WinRegLoadStep1.
                                If oOption.Selected = False Then
                                    LoadParameterValues(objForm)
                                Else
                                    WinRegLoadStep1()
                                End If

                                objForm.PaneLevel = 3
                                objForm.Freeze(False)
                                Exit Sub
                            Case "3"
                                objForm.Freeze(True)

                                PrepareBaseDocDisplay()

                                ' The two validations run in order and the second is skipped if
                                ' the first fails. Each failure path unfreezes before leaving,
                                ' because an early exit without Freeze(False) would leave the form
                                ' frozen.
                                If ValidateConsolidationFields() = False Then
                                    objForm.Freeze(False)
                                    Exit Sub
                                End If

                                If ValidateTargetDocParams() = False Then
                                    objForm.Freeze(False)
                                    Exit Sub
                                End If

                                LoadBaseDocuments()

                                objForm.Items.Item("btnBack").Enabled = True
                                objForm.Freeze(False)
                                Exit Sub


                            ' Pane 4 jumps straight to pane 6 and skips pane 5.
                            Case "4"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 6
                                objForm.Freeze(False)
                                Exit Sub
                            ' Panes 5 and 6 both lead to the confirmation pane 7 once the
                            ' base-document parameters pass. Here the caption becomes "Finish" and
                            ' btnDo is hidden.
                            Case "5", "6"
                                objForm.Freeze(True)

                                If ValidateBaseDocParams() = False Then
                                    objForm.Freeze(False)
                                    Exit Sub
                                End If


                                PrepareConfirmDisplay()
                                objForm.PaneLevel = 7
                                oButtonNext.Caption = "Finish"


                                Dim oRunMod As SAPbouiCOM.OptionBtn
                                oRunMod = CType(objForm.Items.Item("rdbExecute").Specific, SAPbouiCOM.OptionBtn)
                                CType(objForm.Items.Item("btnDo").Specific, SAPbouiCOM.Button).Item.Visible = False
                                objForm.Freeze(False)
                                Exit Sub

                            ' Final pane. The selected run mode decides what Finish does:
                            ' rdbExecute, rdbSaveRun or rdbSaveEx.
                            Case "7"
                                Dim rExecute As SAPbouiCOM.OptionBtn = CType(objForm.Items.Item("rdbExecute").Specific, SAPbouiCOM.OptionBtn)
                                Dim rSaveRun As SAPbouiCOM.OptionBtn = CType(objForm.Items.Item("rdbSaveRun").Specific, SAPbouiCOM.OptionBtn)
                                Dim rSaveExc As SAPbouiCOM.OptionBtn = CType(objForm.Items.Item("rdbSaveEx").Specific, SAPbouiCOM.OptionBtn)

                                ' Both save modes store the parameter set first. If the save
                                ' returns False, nothing is run and the wizard stays open.
                                If rSaveRun.Selected Or rSaveExc.Selected Then
                                    If SaveParameterSet() = False Then Exit Sub
                                End If


                                Dim bw As New BackgroundWorker
                                AddHandler bw.DoWork, AddressOf Bw_DoWork
                                AddHandler bw.RunWorkerCompleted, AddressOf Bw_RunWorkerCompleted


                                ' StaticClass.calculated is shared state set as soon as a run
                                ' starts. A second Finish press therefore never starts another run
                                ' and only asks whether to close. MessageBox returns 1 for the
                                ' first button, "Yes".
                                If StaticClass.calculated = True Then
                                    Dim result As Integer = HandleSAPB1.SBO_Application.MessageBox("Do you want to close this wizard?", 4, "Yes", "No", "")

                                    Select Case result
                                        Case 1
                                            objForm.Close()
                                            Exit Sub
                                    End Select
                                Else
                                    If rExecute.Selected Then


                                        ' Process runs on a new thread set to STA before Start, as
                                        ' COM UI objects require. The flag is set right after
                                        ' Start, not when the work completes.
                                        Dim oThread As New System.Threading.Thread(AddressOf Process)
                                        oThread.SetApartmentState(ApartmentState.STA)
                                        oThread.Start()

                                        StaticClass.calculated = True

                                    ElseIf rSaveRun.Selected Then

                                        ' The BackgroundWorker and its handlers are created on
                                        ' every Finish press, but it is started only in this
                                        ' save-and-run mode.
                                        bw.RunWorkerAsync()
                                        StaticClass.calculated = True

                                    Else
                                        ' The remaining mode is save-and-exit, so the form closes
                                        ' after the save without running anything.
                                        objForm.Close()
                                    End If
                                End If

                        End Select

                    End If

                Case "ckConsUdf"
                    ' Handled after the action, once the checkbox's bound "consudf" value in row 0
                    ' of dt has been updated.
                    If pVal.BeforeAction = False Then


                        objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        objForm.Items.Item("consby001").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Dim dtm As SAPbouiCOM.DataTable
                        dtm = objForm.DataSources.DataTables.Item("dt")

                        ' Both the base UDF combo and the target field combo follow the checkbox.
                        ' They are enabled only when consudf is "Y".
                        If dtm.GetValue("consudf", 0).ToString.Trim().ToUpper() = "Y" Then
                            objForm.Items.Item("cmbBaseUdf").Enabled = True
                            objForm.Items.Item("cmbTarFre").Enabled = True
                        Else
                            objForm.Items.Item("cmbBaseUdf").Enabled = False
                            objForm.Items.Item("cmbTarFre").Enabled = False
                        End If
                    End If

                Case "ckConsUdf2"

                    If pVal.BeforeAction = False Then
                        objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        objForm.Items.Item("consby001").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Dim dtm As SAPbouiCOM.DataTable
                        dtm = objForm.DataSources.DataTables.Item("dt")
                        ' Same rule as ckConsUdf, applied to the second pair of combos and the
                        ' "consudf2" column.
                        If dtm.GetValue("consudf2", 0).ToString.Trim().ToUpper() = "Y" Then
                            objForm.Items.Item("cmbBasUdf2").Enabled = True
                            objForm.Items.Item("cmbTarFre2").Enabled = True
                        Else
                            objForm.Items.Item("cmbBasUdf2").Enabled = False
                            objForm.Items.Item("cmbTarFre2").Enabled = False
                        End If
                    End If

                Case "btnDelete"

                    DeleteParameterValues(objForm)

                Case "btnBack"
                    ' Backward moves are 2→1 (Back disabled again), 3→2, 4/5→3, 6→5, 7→5 and 8→7.
                    If pVal.BeforeAction = True Then
                        oButtonNext.Caption = "Next >"
                        objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

                        Select Case objForm.PaneLevel
                            Case "2"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 1
                                objForm.Items.Item("btnBack").Enabled = False
                                objForm.Freeze(False)
                                Exit Sub
                            Case "3"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 2
                                objForm.Freeze(False)
                                Exit Sub
                            Case "4", "5"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 3
                                objForm.Freeze(False)
                                Exit Sub
                            Case "6"
                                ' If PrepareBackSelDisplay returns False, setting BubbleEvent to
                                ' False cancels the click and the form stays on pane 6.
                                If PrepareBackSelDisplay() = False Then
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                objForm.Freeze(True)

                                ' Next is explicitly re-enabled when returning to pane 5.
                                objForm.Items.Item("btnNext").Enabled = True
                                objForm.PaneLevel = 5
                                objForm.Freeze(False)
                                Exit Sub
                            Case "7"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 5
                                objForm.Freeze(False)
                                Exit Sub


                            Case "8"
                                objForm.Freeze(True)
                                objForm.PaneLevel = 7
                                objForm.Freeze(False)
                                Exit Sub
                        End Select

                    End If

                Case "btnFind"
                    If pVal.BeforeAction = True Then
                        LoadFindDocuments()

                    End If

                Case "btnChkAll", "chkAllGen"

                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    dt = objForm.DataSources.DataTables.Item("dtgridSel")
                    objForm.Freeze(True)
                    ' Sets Sel to "Y" on every grid row inside one Freeze so the grid repaints
                    ' once. An empty table skips the loop.
                    For row = 0 To dt.Rows.Count - 1
                        dt.SetValue("Sel", row, "Y")
                    Next
                    objForm.Freeze(False)


                Case "btnCleAll", "cleAllGen"

                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    dt = objForm.DataSources.DataTables.Item("dtgridSel")
                    objForm.Freeze(True)
                    ' Same as select-all but writes "N" to every row.
                    For row = 0 To dt.Rows.Count - 1
                        dt.SetValue("Sel", row, "N")
                    Next
                    objForm.Freeze(False)

                Case "btnDo"
                    If pVal.BeforeAction = True Then

                        ' Starts Process on its own STA thread in the same way as the Execute
                        ' mode, but without setting StaticClass.calculated.
                        Dim oThread As New System.Threading.Thread(AddressOf Process)
                        oThread.SetApartmentState(ApartmentState.STA)
                        oThread.Start()
                    End If

                Case "btnStop"

                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    dt = objForm.DataSources.DataTables.Item("dt")
                    ' Writes 1 to the flag column of row 0 in dt. This is the only effect of
                    ' btnStop here, so any code reading that column can see the stop request.
                    dt.SetValue("flag", 0, 1)

                Case "chkcost"
                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    objForm.Freeze(True)
                    dt = objForm.DataSources.DataTables.Item("dt")
                    ' Together with chkcodef, this keeps the rule that consst set to "Y" implies
                    ' consdef is "Y". Turning consst on forces consdef on.
                    If dt.GetValue("consst", 0) = "Y" Then
                        dt.SetValue("consdef", 0, "Y")
                    End If
                    objForm.Freeze(False)


                Case "chkcodef"
                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    objForm.Freeze(True)
                    dt = objForm.DataSources.DataTables.Item("dt")

                    ' The reverse side of that rule: turning consdef off forces consst off.
                    If dt.GetValue("consdef", 0) = "N" Then
                        dt.SetValue("consst", 0, "N")
                    End If
                    objForm.Freeze(False)

                Case "chknac"
                    objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    objForm.Freeze(True)
                    dt = objForm.DataSources.DataTables.Item("dt")
                    If dt.GetValue("consnac", 0) = "N" Then
                        dt.SetValue("consnac", 0, "N")

                    End If
                    objForm.Freeze(False)

                Case "btnPrint"
                    If pVal.BeforeAction = True Then
                        PrintDocuments()
                    End If

                Case "chkDRAFT"
                    ' Re-applies the draft rules each time the draft checkbox is pressed.
                    SetBaseCheckDocTypeStatus(FormUID, pVal)


            End Select

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the current pane to a step caption: pane 3 gives "Step 1 of 3", 5 gives "Step 2 of 3"
    ''' and 7 gives "Step 3 of 3". Any other pane blanks the label.
    ''' </summary>
    Private Sub SetStepLabel(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)

        Dim objForm As SAPbouiCOM.Form
        Dim text As String = ""

        Try

            objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            Select Case objForm.PaneLevel
                Case "3"
                    text = "Step 1 of 3"
                Case "5"
                    text = "Step 2 of 3"
                Case "7"
                    text = "Step 3 of 3"
            End Select
            CType(objForm.Items.Item("lblpnumber").Specific, SAPbouiCOM.StaticText).Caption = text

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' When chkDRAFT is "Y", the five base-document type checkboxes are set to "N" and disabled, so
    ''' a draft run never includes them. Otherwise PrepareBaseDocDisplay sets up the display again.
    ''' </summary>
    Private Sub SetBaseCheckDocTypeStatus(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Try


            Dim objForm As SAPbouiCOM.Form
            objForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            Dim dtm As SAPbouiCOM.DataTable
            dtm = objForm.DataSources.DataTables.Item("dt")

            objForm.Freeze(True)
            If dtm.GetValue("chkDRAFT", 0).ToString.Trim().ToUpper() = "Y" Then
                dtm.SetValue("chkSQ", 0, "N")
                dtm.SetValue("chkSO", 0, "N")
                dtm.SetValue("chkDLV", 0, "N")
                dtm.SetValue("chkRET", 0, "N")
                dtm.SetValue("chkARI", 0, "N")
                objForm.Items.Item("chkSQ").Enabled = False
                objForm.Items.Item("chkSO").Enabled = False
                objForm.Items.Item("chkDLV").Enabled = False
                objForm.Items.Item("chkRET").Enabled = False
                objForm.Items.Item("chkARI").Enabled = False


            Else
                PrepareBaseDocDisplay()
            End If
            objForm.Freeze(False)




        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the series combo for the target document in "tardoc". The form is looked up by its
    ''' fixed UID rather than a passed FormUID.
    ''' </summary>
    Private Sub LoadTargetDocSeries()
        Try
            Dim objForm As SAPbouiCOM.Form
            Dim oSeriesCmb As SAPbouiCOM.ComboBox
            objForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            oSeriesCmb = CType(objForm.Items.Item("cmbSeries").Specific, SAPbouiCOM.ComboBox)
            Dim cmb As New ComboData

            Dim doctype As Integer = GlobalFunctions.GetDocumentType(CStr(objForm.DataSources.DataTables.Item("dt").GetValue("tardoc", 0)))
            ' A document type of 0 or less means no usable target. The series list is then
            ' emptied, the combo disabled and the stored series blanked, so no series from the
            ' previous target is left selected.
            If doctype > 0 Then
                ComboData.LoadDocumentSeries(oSeriesCmb, doctype)
                objForm.Items.Item("cmbSeries").Enabled = True
            Else
                ComboData.ClearValidValues(oSeriesCmb.ValidValues)
                objForm.Items.Item("cmbSeries").Enabled = False
                objForm.DataSources.DataTables.Item("dt").SetValue("series", 0, "")
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try


    End Sub

    ''' <summary>
    ''' In "UI" mode the delivery date is entered by the user, so the field is enabled and prefilled
    ''' with the current date and time. In any other mode it is disabled and cleared.
    ''' </summary>
    Private Sub SetDueDateMode()
        Dim objForm As SAPbouiCOM.Form
        Try

            objForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            If objForm.DataSources.DataTables.Item("dt").GetValue("delmode", 0) = "UI" Then
                objForm.Items.Item("txtDelDate").Enabled = True
                objForm.DataSources.DataTables.Item("dt").SetValue("deldate", 0, Now)
            Else
                objForm.Items.Item("txtDelDate").Enabled = False
                objForm.DataSources.DataTables.Item("dt").SetValue("deldate", 0, "")
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try


    End Sub

    ''' <summary>
    ''' Both combos are handled only after the action, when the newly selected value is already in
    ''' the data table that the called methods read.
    ''' </summary>
    Private Sub Event_ComboSelect(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.ItemUID
                Case "cmbTarDoc"
                    If pVal.BeforeAction = True Then Exit Sub
                    LoadTargetDocSeries()
                Case "cmbDelMod"
                    If pVal.BeforeAction = True Then Exit Sub
                    SetDueDateMode()
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only after validation, then copies the posting date into docdate. Each validation of
    ''' txtPosDate overwrites any document date entered earlier.
    ''' </summary>
    Private Sub Event_Validate(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction Then Exit Sub

            Dim oForm As SAPbouiCOM.Form
            oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            Select Case pVal.ItemUID
                Case "txtPosDate"
                    Dim oDataTable As SAPbouiCOM.DataTable = Nothing
                    oDataTable = oForm.DataSources.DataTables.Item("dt")
                    oDataTable.SetValue("docdate", 0, oDataTable.GetValue("postdate", 0))
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region


End Class
