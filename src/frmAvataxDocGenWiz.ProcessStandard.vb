' Runs the wizard's standard mode. It reads the option checkboxes and consolidation settings from
' the form's "dt" parameter table into the shared gData model, then queues every selected grid row
' that has no created document yet. It builds a DocGenTargetModel from the target header settings
' and passes both models to DocGenWizard.Process. After that it writes each base document's
' outcome back into its grid row. Option Compare Text makes the "Y"/"N" tests and the Select Case
' label matches case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex.SBO10UserInterface
Imports Valrabex.AvataxLogic
Imports Valrabex.Common
Imports Valrabex.AvataxLogic.Models
Imports Avalara.AvaTax.RestClient


Partial Public Class frmAvataxDocGenWiz


#Region "Process Standard Mode"

    Private Sub ProcessStandard()
        Dim oForm As SAPbouiCOM.Form = SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
        Dim oDtMatParam As SAPbouiCOM.DataTable = Nothing
        Dim oDtMatSel As SAPbouiCOM.DataTable
        Try
            oDtMatSel = oForm.DataSources.DataTables.Item("dtgridSel")
            oDtMatParam = oForm.DataSources.DataTables.Item("dt")

            ' Flag 0 marks the run as in progress. The empty-selection exit, normal completion and
            ' the Catch block all set it to 2.
            oDtMatParam.SetValue("flag", 0, 0)

            ' gData is rebuilt on every run, so results from an earlier run are dropped. The
            ' wizard later reads and updates this same object.
            gData = New DocGenProcessModel
            gData.AddCaption = IIf(oDtMatParam.GetValue("chkAddCapt", 0) = "Y", True, False)
            gData.PreventLinesQtyZero = IIf(oDtMatParam.GetValue("chkQtyZe", 0) = "Y", True, False)
            gData.UpdateUDFsFromBaseDocs = IIf(oDtMatParam.GetValue("chkUpdUDF", 0) = "Y", True, False)
            gData.CloseBaseDocs = IIf(oDtMatParam.GetValue("chkCloBas", 0) = "Y", True, False)
            ' The checkbox means "keep draft", so the value is inverted: "N" gives DeleteDraft
            ' True and "Y" gives False.
            gData.DeleteDraft = IIf(oDtMatParam.GetValue("chkKeepDrf", 0) = "N", True, False)
            gData.CopyAvataxFreights = IIf(oDtMatParam.GetValue("chkCpAvF", 0) = "Y", True, False)

            ' Optional consolidation is on when at least one of the four consby fields is
            ' non-empty. When all four are blank, the Consby properties are not assigned at all.
            If oDtMatParam.GetValue("consby1", 0) <> "" Or oDtMatParam.GetValue("consby2", 0) <> "" Or oDtMatParam.GetValue("consby3", 0) <> "" Or oDtMatParam.GetValue("consby4", 0) <> "" Then
                gData.Consby1 = oDtMatParam.GetValue("consby1", 0)
                gData.Consby2 = oDtMatParam.GetValue("consby2", 0)
                gData.Consby3 = oDtMatParam.GetValue("consby3", 0)
                gData.Consby4 = oDtMatParam.GetValue("consby4", 0)
                gData.ConsolidateOptional = True
            Else
                gData.ConsolidateOptional = False
            End If

            If oDtMatParam.GetValue("consdef", 0) = "Y" Then
                gData.ConsolidateDefault = True
            Else
                gData.ConsolidateDefault = False
            End If

            If oDtMatParam.GetValue("consst", 0) = "Y" Then
                gData.ConsolidateShipTo = True
            Else
                gData.ConsolidateShipTo = False
            End If

            If oDtMatParam.GetValue("consbp", 0) = "Y" Then
                gData.ConsolidateBP = True
            Else
                gData.ConsolidateBP = False
            End If

            If oDtMatParam.GetValue("noconsblank", 0) = "Y" Then
                gData.NoConsBlank = True
            Else
                gData.NoConsBlank = False
            End If

            If oDtMatParam.GetValue("consnac", 0) = "Y" Then
                gData.ConsolidateNumAtCard = True
            Else
                gData.ConsolidateNumAtCard = False
            End If

            'new since 2.0.23
            If oDtMatParam.GetValue("consudf", 0) = "Y" Then
                ' The base UDF and the target freight code are read only when this option is
                ' checked. Otherwise they keep the new model's defaults.
                gData.ConsolidateUdfToFreight = True
                gData.ConsolidateUdfToFreight_UDF = oDtMatParam.GetValue("baseudf", 0)
                gData.ConsolidateUdfToFreight_FreightCode = oDtMatParam.GetValue("tarfreight", 0)
            Else
                gData.ConsolidateUdfToFreight = False
            End If
            If oDtMatParam.GetValue("consudf2", 0) = "Y" Then
                gData.ConsolidateUdfToFreight2 = True
                gData.ConsolidateUdfToFreight_UDF2 = oDtMatParam.GetValue("baseudf2", 0)
                gData.ConsolidateUdfToFreight_FreightCode2 = oDtMatParam.GetValue("tarfreight2", 0)
            Else
                gData.ConsolidateUdfToFreight2 = False
            End If

            ' The buttons are disabled for the whole run. Finally turns them back on, including
            ' after the early exit or an exception.
            SetButtonsStatus(False)

            gCountTotalRows = 0
            gCountActualRow = 0

            Dim i As Integer

            For i = 0 To oDtMatSel.Rows.Count - 1
                If oDtMatSel.GetValue("Sel", i) = "Y" Then
                    ' Created is only filled in for rows that succeeded (see the write-back loop).
                    ' A repeated run therefore retries only the rows that failed or have not yet
                    ' been processed.
                    If oDtMatSel.GetValue("Created", i) < 1 Then 'if its row dont have a created doc then add it; if it has created doc, its already processed.

                        Dim setDoc As New DocGenBaseDocModel
                        ' The grid row index is kept so each result can be written back to the
                        ' right row once Process returns.
                        setDoc.Row = i
                        setDoc.BaseDocEntry = CInt(oDtMatSel.GetValue("Doc", i))

                        ' A label that matches no case leaves DocType at the model's default.
                        Select Case oDtMatSel.GetValue("Document", i)
                            Case "Sales Order" : setDoc.DocType = BoObjectTypes.oOrders
                            Case "Quotation" : setDoc.DocType = BoObjectTypes.oQuotations
                            Case "Delivery" : setDoc.DocType = BoObjectTypes.oDeliveryNotes
                            Case "Return" : setDoc.DocType = BoObjectTypes.oReturns
                            Case "A/R Invoice" : setDoc.DocType = BoObjectTypes.oInvoices
                        End Select

                        ' This check runs after the Select. A label such as "Draft Sales Order"
                        ' matches no case above and is then set to oDrafts here.
                        If oDtMatSel.GetValue("Document", i).ToString.StartsWith("Draft") Then 'special case we send from draft, we use type otdrf: 112
                            setDoc.DocType = BoObjectTypes.oDrafts 'draft, special case
                        End If

                        ' The count only includes rows actually queued. Selected rows that were
                        ' already created are not counted.
                        gCountTotalRows += 1
                        gData.BaseDocs.Add(setDoc)

                    End If
                End If
            Next

            ' If nothing is selected, or every selected row already has a created document, the
            ' sub exits before building the target model, with the run marked done. Finally still
            ' re-enables the buttons and unfreezes the form.
            If gData.BaseDocs.Count < 1 Then
                oDtMatParam.SetValue("flag", 0, 2)
                Exit Sub
            End If


            'PREPARE CONFIG MODEL!


            'get header values for every line
            Dim m As New DocGenTargetModel

            ' "Y" makes the posting date follow the current date; any other value uses the
            ' document date mode.
            If oDtMatParam.GetValue("postdat", 0) = "Y" Then
                m.PostingDateMode = Models.Enums.DocDateModeType.CurrentDate
            Else
                m.PostingDateMode = Models.Enums.DocDateModeType.DocDate
            End If

            m.DocumentDate = oDtMatParam.GetValue("docdate", 0)
            m.PostingDate = oDtMatParam.GetValue("postdate", 0)
            m.DocDueDate = oDtMatParam.GetValue("deldate", 0)
            ' An empty or unrecognised delmode falls back to the same mode as "UI".
            Select Case oDtMatParam.GetValue("delmode", 0)
                Case "UI"
                    m.DocDueDateMode = Models.Enums.DocDueDateModeType.UseTargetDeliveryDateAsDueDate
                Case "TT"
                    m.DocDueDateMode = Models.Enums.DocDueDateModeType.AddTargetTemplatePaymentTermDays
                Case "DT"
                    m.DocDueDateMode = Models.Enums.DocDueDateModeType.AddDocumentDateDays
                Case "UT"
                    m.DocDueDateMode = Models.Enums.DocDueDateModeType.UseTargetTemplateAsDueDate
                Case Else
                    m.DocDueDateMode = Models.Enums.DocDueDateModeType.UseTargetDeliveryDateAsDueDate
            End Select

            Select Case oDtMatParam.GetValue("tardoc", 0)
                Case "Sales Order"
                    m.TargetDoc = BoObjectTypes.oOrders
                Case "Delivery"
                    m.TargetDoc = BoObjectTypes.oDeliveryNotes
                Case "Return"
                    m.TargetDoc = BoObjectTypes.oReturns
                Case "A/R Invoice"
                    m.TargetDoc = BoObjectTypes.oInvoices
                ' A reserve invoice is still created as an oInvoices object; IsReserveInvoice is
                ' what tells it apart from a regular A/R Invoice. An unmatched tardoc leaves
                ' TargetDoc unset on the model.
                Case "A/R Reserve Invoice" 'tricky part
                    m.TargetDoc = BoObjectTypes.oInvoices
                    m.IsReserveInvoice = True
                Case "A/R Credit Memo"
                    m.TargetDoc = BoObjectTypes.oCreditNotes
            End Select

            m.Series = oDtMatParam.GetValue("series", 0)
            ' Draft and series are passed as given. The wizard decides how to use them.
            m.IsDraft = IIf(oDtMatParam.GetValue("draft", 0) = "Y", True, False)

            Dim stat As StaticText = oForm.Items.Item("lblStatus").Specific

            'Actual call.. see you on other side
            gData.LabelStatus = stat 'show something about progress during the process wizard

            Dim wiz As New DocGenWizard
            ' Process fills in ProcessSucceed, TargetDocEntry, TargetDocNo and the messages on
            ' each entry of gData.BaseDocs. The loop below relies on those fields.
            wiz.Process(m, gData)

            'on other side.. more code here
            oForm.Freeze(True)

            ' The form stays frozen while rows are updated. Finally unfreezes it.
            For Each bd As DocGenBaseDocModel In gData.BaseDocs
                If bd.ProcessSucceed Then
                    oDtMatSel.SetValue("Result", bd.Row, "Success")
                    oDtMatSel.SetValue("Created", bd.Row, bd.TargetDocEntry)
                    oDtMatSel.SetValue("TargetDocNo", bd.Row, bd.TargetDocNo)
                    ' An empty post message on a successful document means no posting was
                    ' attempted, so a fixed text is shown instead.
                    If bd.ProcessPostMessage = "" Then
                        oDtMatSel.SetValue("Message", bd.Row, "Created, did not attempt to Post")
                    Else
                        oDtMatSel.SetValue("Message", bd.Row, bd.ProcessPostMessage)
                    End If
                Else
                    oDtMatSel.SetValue("Result", bd.Row, "Failed")
                    oDtMatSel.SetValue("Message", bd.Row, bd.ProcessMessage)
                End If
            Next

            oDtMatParam.SetValue("flag", 0, 2) 'set flag below 2 process is done

        Catch ex As System.Exception
            ' If an exception occurs, the grid rows are not updated, and the logger is called with
            ' its third argument set to True.
            Logger.Ex(ex, "", True)
            oDtMatParam.SetValue("flag", 0, 2) 'set flag below 2 process is done

        Finally
            ' This runs on every exit path, including the early Exit Sub when nothing was queued.
            SetButtonsStatus(True)
            oForm.Freeze(False)
        End Try

    End Sub

#End Region


End Class
