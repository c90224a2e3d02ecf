' Runs the document generation wizard through the service-layer model. Wizard options are read
' from the single-row "dt" parameter table, and the selected grid rows in "dtgridSel" are queued
' as base documents. A target-document model is filled in, and the call blocks until the wizard's
' Process finishes. Each base document's outcome is then written back to the grid row it came
' from. The "flag" cell in "dt" is 0 while running and 2 when finished, and buttons are disabled
' for the run and restored in Finally. Option Compare Text makes the "=" string tests below
' case-insensitive.
Option Compare Text
Option Explicit On
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex.AvataxLogic
Imports Valrabex.AvataxLogic.Models

Partial Public Class frmAvataxDocGenWiz

    ''-----------------------------------------------
    ''Replace Old process
    ''-----------------------------------------------
    Private Sub ProcessServiceLayer()
        Dim oForm As Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
        Dim oDtParams As DataTable = Nothing
        Dim oDocGenWizModel As New DocGenTargetModel
        Try
            Dim oDtStatus As DataTable = oForm.DataSources.DataTables.Item("dtgridSel")
            oDtParams = oForm.DataSources.DataTables.Item("dt")


            ' Flag 0 marks the run as active; every exit path that follows sets it to 2.
            oDtParams.SetValue("flag", 0, 0) ' To Running


            ' A fresh shared model is created for each run, so options and base documents from an
            ' earlier run do not carry over. It holds the status label, form and grid table, so
            ' the wizard can report progress against them.
            gDataServiceLayer = New DocGenProcessModelServiceLayer

            gDataServiceLayer.LabelStatus = oForm.Items.Item("lblStatus").Specific
            gDataServiceLayer.form = oForm
            gDataServiceLayer.dt = oDtStatus

            ' Checkbox values become booleans only when they equal "Y"; any other value, including
            ' blank, means False.
            gDataServiceLayer.AddCaption = IIf(oDtParams.GetValue("chkAddCapt", 0) = "Y", True, False)
            gDataServiceLayer.PreventLinesQtyZero = IIf(oDtParams.GetValue("chkQtyZe", 0) = "Y", True, False)
            gDataServiceLayer.UpdateUDFsFromBaseDocs = IIf(oDtParams.GetValue("chkUpdUDF", 0) = "Y", True, False)
            gDataServiceLayer.CloseBaseDocs = IIf(oDtParams.GetValue("chkCloBas", 0) = "Y", True, False)
            ' This flag is inverted: the draft is deleted only when the keep-draft box holds "N".
            gDataServiceLayer.DeleteDraft = IIf(oDtParams.GetValue("chkKeepDrf", 0) = "N", True, False)
            gDataServiceLayer.CopyAvataxFreights = IIf(oDtParams.GetValue("chkCpAvF", 0) = "Y", True, False)

            ' General Consolidation data
            If (oDtParams.GetValue("consby1", 0) <> "") Or (oDtParams.GetValue("consby2", 0) <> "") Or (oDtParams.GetValue("consby3", 0) <> "") Or (oDtParams.GetValue("consby4", 0) <> "") Then
                ' Consolidation Options
                gDataServiceLayer.Consby1 = oDtParams.GetValue("consby1", 0)
                ' This branch is reached when at least one of the four keys is non-empty. All four
                ' are then copied, blanks included. For example, consby1 blank and consby2 "X"
                ' still sets ConsolidateOptional and copies the blank consby1.
                gDataServiceLayer.Consby2 = oDtParams.GetValue("consby2", 0)
                gDataServiceLayer.Consby3 = oDtParams.GetValue("consby3", 0)
                gDataServiceLayer.Consby4 = oDtParams.GetValue("consby4", 0)
                gDataServiceLayer.ConsolidateOptional = True
            Else
                gDataServiceLayer.ConsolidateOptional = False
            End If
            'End of general Consolidation Options

            If (oDtParams.GetValue("consdef", 0) = "Y") Then
                ' Each of these "Y" checks sets its own flag independently of the optional
                ' consolidation keys above.
                gDataServiceLayer.ConsolidateDefault = True
            Else
                gDataServiceLayer.ConsolidateDefault = False
            End If

            If (oDtParams.GetValue("consst", 0) = "Y") Then
                gDataServiceLayer.ConsolidateShipTo = True
            Else
                gDataServiceLayer.ConsolidateShipTo = False
            End If

            If (oDtParams.GetValue("consbp", 0) = "Y") Then
                gDataServiceLayer.ConsolidateBP = True
            Else
                gDataServiceLayer.ConsolidateBP = False
            End If

            If (oDtParams.GetValue("noconsblank", 0) = "Y") Then
                gDataServiceLayer.NoConsBlank = True
            Else
                gDataServiceLayer.NoConsBlank = False
            End If

            ' TO ITEM UI
            If (oDtParams.GetValue("consnac", 0) = "Y") Then
                gDataServiceLayer.ConsolidateNumAtCard = True
            Else
                gDataServiceLayer.ConsolidateNumAtCard = False
            End If

            ' TO UDF
            If (oDtParams.GetValue("consudf", 0) = "Y") Then
                gDataServiceLayer.ConsolidateUdfToFreight = True
                ' The UDF name and freight code are only assigned when the option is on; otherwise
                ' this code leaves them unset.
                gDataServiceLayer.ConsolidateUdfToFreight_UDF = oDtParams.GetValue("baseudf", 0)
                gDataServiceLayer.ConsolidateUdfToFreight_FreightCode = oDtParams.GetValue("tarfreight", 0)
            Else
                gDataServiceLayer.ConsolidateUdfToFreight = False
            End If

            ' TO UDF
            If (oDtParams.GetValue("consudf2", 0) = "Y") Then
                gDataServiceLayer.ConsolidateUdfToFreight2 = True
                gDataServiceLayer.ConsolidateUdfToFreight_UDF2 = oDtParams.GetValue("baseudf2", 0)
                gDataServiceLayer.ConsolidateUdfToFreight_FreightCode2 = oDtParams.GetValue("tarfreight2", 0)
            Else
                gDataServiceLayer.ConsolidateUdfToFreight2 = False
            End If

            ' Disabling the buttons here, before rows are read, keeps the user from starting a
            ' second run while this one is in progress.
            SetButtonsStatus(False)

            Dim oDocName As Object

            ' gCountTotalRows grows by one for each queued row; gCountActualRow starts at zero for
            ' the wizard to advance.
            gCountTotalRows = 0
            gCountActualRow = 0
            '=================================================================
            'LOAD BASE DOCUMENTS ON LIST TO PROCESS
            '=================================================================
            Dim oRowIndex As Integer
            For oRowIndex = 0 To oDtStatus.Rows.Count - 1
                If oDtStatus.GetValue("Sel", oRowIndex) = "Y" Then
                    ' Created holds the target DocEntry written after an earlier success.
                    ' Rerunning after a partial run therefore only queues rows whose Created is
                    ' still below 1.
                    If oDtStatus.GetValue("Created", oRowIndex) < 1 Then


                        Dim oBaseDoc As New DocGenBaseDocModelServiceLayer

                        ' Row keeps the grid index so the results loop can write back to the same
                        ' row after the wizard returns.
                        oBaseDoc.Row = oRowIndex
                        oBaseDoc.BaseDocEntry = oDtStatus.GetValue("Doc", oRowIndex)
                        oBaseDoc.ProcessMessage = ""


                        oDocName = oDtStatus.GetValue("Document", oRowIndex)
                        ' "A/R Invoice" and "Invoice" both map to oInvoices. A name not listed
                        ' here leaves DocType unset.
                        If oDocName = "Sales Order" Then
                            oBaseDoc.DocType = "oOrders"
                        ElseIf oDocName = "Delivery" Then
                            oBaseDoc.DocType = "oDeliveryNotes"
                        ElseIf oDocName = "Quotation" Then
                            oBaseDoc.DocType = "oQuotations"
                        ElseIf oDocName = "Return" Then
                            oBaseDoc.DocType = "oReturns"
                        ElseIf oDocName = "A/R Invoice" Then
                            oBaseDoc.DocType = "oInvoices"
                        ElseIf oDocName = "Invoice" Then
                            oBaseDoc.DocType = "oInvoices"
                        End If

                        ' String.StartsWith ignores Option Compare Text, so this test is
                        ' case-sensitive. Any name beginning with "Draft" becomes oDrafts,
                        ' overriding the mapping above.
                        If oDtStatus.GetValue("Document", oRowIndex).ToString().StartsWith("Draft") Then
                            oBaseDoc.DocType = "oDrafts"
                        End If

                        gCountTotalRows += 1
                        gDataServiceLayer.BaseDocs.Add(oBaseDoc)
                    End If
                End If
            Next

            ' With nothing queued the run ends at once. Finally still re-enables the buttons.
            If (gDataServiceLayer.BaseDocs.Count() < 1) Then
                oDtParams.SetValue("flag", 0, 2)
                Exit Sub
            End If

            '--------------------------------------------------
            ' Target Document 
            '--------------------------------------------------------
            oDocGenWizModel.DocumentDate = oDtParams.GetValue("docdate", 0)
            oDocGenWizModel.PostingDate = oDtParams.GetValue("postdate", 0)
            oDocGenWizModel.DocDueDate = oDtParams.GetValue("deldate", 0)
            ' "Y" selects the current date as posting date; any other value uses the document
            ' date.
            If (oDtParams.GetValue("postdat", 0) = "Y") Then
                oDocGenWizModel.PostingDateMode = Models.Enums.DocDateModeType.CurrentDate
            Else
                oDocGenWizModel.PostingDateMode = Models.Enums.DocDateModeType.DocDate
            End If

            ' An unrecognised delivery-mode code leaves DocDueDateMode unset in this method.
            Dim oDelMode As Object = oDtParams.GetValue("delmode", 0)
            If (oDelMode = "UI") Then
                oDocGenWizModel.DocDueDateMode = Models.Enums.DocDueDateModeType.UseTargetDeliveryDateAsDueDate
            ElseIf (oDelMode = "TT") Then
                oDocGenWizModel.DocDueDateMode = Models.Enums.DocDueDateModeType.AddTargetTemplatePaymentTermDays
            ElseIf (oDelMode = "DT") Then
                oDocGenWizModel.DocDueDateMode = Models.Enums.DocDueDateModeType.AddDocumentDateDays
            ElseIf (oDelMode = "UT") Then
                oDocGenWizModel.DocDueDateMode = Models.Enums.DocDueDateModeType.UseTargetTemplateAsDueDate
            End If

            Dim oTargetDoc As Object = oDtParams.GetValue("tardoc", 0)

            ' "A/R Reserve Invoice" also maps to oInvoices but additionally sets IsReserveInvoice.
            ' Quotation is accepted as a base document type but not as a target.
            If oTargetDoc = "Sales Order" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oOrders
            ElseIf oTargetDoc = "Delivery" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
            ElseIf oTargetDoc = "Return" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oReturns
            ElseIf oTargetDoc = "A/R Invoice" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oInvoices
            ElseIf oTargetDoc = "A/R Reserve Invoice" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oInvoices
                oDocGenWizModel.IsReserveInvoice = True
            ElseIf oTargetDoc = "A/R Credit Memo" Then
                oDocGenWizModel.TargetDoc = SAPbobsCOM.BoObjectTypes.oCreditNotes
            End If

            oDocGenWizModel.Series = oDtParams.GetValue("series", 0)
            oDocGenWizModel.IsDraft = IIf(oDtParams.GetValue("draft", 0) = "Y", True, False)

            Dim oWizard As New DocGenWizardServiceLayer
            ' Wait blocks this thread until the asynchronous process completes. A failure inside
            ' it surfaces here wrapped in an AggregateException and reaches the Catch below.
            oWizard.Process(oDocGenWizModel, gDataServiceLayer).Wait()

            ' Freezing the form during the row-by-row updates avoids repainting after each
            ' SetValue; Finally unfreezes it.
            oForm.Freeze(True)
            For Each oBaseModel As DocGenBaseDocModelServiceLayer In gDataServiceLayer.BaseDocs
                If oBaseModel.ProcessSucceed Then
                    oDtStatus.SetValue("Result", oBaseModel.Row, "Success")
                    ' Storing the new DocEntry in Created is what makes the row-selection loop
                    ' skip this row on a later run.
                    oDtStatus.SetValue("Created", oBaseModel.Row, oBaseModel.TargetDocEntry)
                    oDtStatus.SetValue("TargetDocNo", oBaseModel.Row, oBaseModel.TargetDocNo)


                    ' An empty post message is reported as a document created without a posting
                    ' attempt.
                    If oBaseModel.ProcessPostMessage = "" Then
                        oDtStatus.SetValue("Message", oBaseModel.Row, "Created, did not attempt to Post")
                    Else
                        oDtStatus.SetValue("Message", oBaseModel.Row, oBaseModel.ProcessPostMessage)
                    End If

                Else
                    ' Failed rows keep Created unchanged, so they are queued again on the next
                    ' run.
                    oDtStatus.SetValue("Result", oBaseModel.Row, "Failed")
                    oDtStatus.SetValue("Message", oBaseModel.Row, oBaseModel.ProcessMessage)
                End If
            Next

            oDtParams.SetValue("flag", 0, 2) ' Finish

        Catch ex As Exception
            ' After logging, the flag is still set to finished, so anything watching it does not
            ' wait on a run that has stopped.
            Logger.Ex(ex, "", True)
            oDtParams.SetValue("flag", 0, 2) ' Finish
        Finally
            ' This runs on every path, including the early exit when nothing was queued.
            SetButtonsStatus(True)
            oForm.Freeze(False)
        End Try
    End Sub

    ''Enable or disable buttons
    Private Sub SetButtonsStatus(ByVal pState As Boolean)
        Try
            ' All four action buttons follow pState, while Stop takes the opposite value, so Stop
            ' is usable only while a run is active.
            Dim oForm As Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")

            oForm.Items.Item("btnDo").Enabled = pState
            oForm.Items.Item("btnPrint").Enabled = pState
            oForm.Items.Item("2").Enabled = pState
            oForm.Items.Item("btnBack").Enabled = pState
            oForm.Items.Item("btnStop").Enabled = Not pState

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Sub Bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' This handler runs on the background worker's thread and calls Process.
        Process()
    End Sub

    Private Sub Bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The parameter set is saved after the worker completes, whether Process succeeded or not,
        ' because this handler does not check the event arguments.
        SaveParameterSet()
    End Sub

End Class
