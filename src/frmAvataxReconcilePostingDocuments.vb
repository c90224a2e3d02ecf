' Lists SAP sales documents chosen by a set of filters, checks the selected ones against Avatax,
' and then posts, adjusts or commits them there. MenuEvent creates the form and seeds the single
' filter row in "dt". LoadSapDocuments builds one UNION ALL query from resource strings, using
' SetWhereFilter and GetFilteredBPs for the filters, and fills the "dtdata" grid.
' GetAvataxDocuments, PostThread and CommitThread run on threads started from Event_ItemPressed.
' Each one sets "working" to 1, locks the buttons, polls that flag once per row so the Stop button
' can end it, and finishes through ThreadStopButtons. Posting reads the "Exists in Avatax" values
' that the query step writes, so rows that were never queried are posted as new documents.
Option Compare Text

Imports System.Threading
Imports SAPbouiCOM
Imports Valrabex.AvataxLogic

''' <summary>
''' Reconciliation form "VALRABEX_ATX_RCP". Table "dt" has one row that holds the filters, the
''' commit mode and the "working" flag shared with the worker threads. "dtdata" holds one grid row
''' per SAP document. Option Compare Text makes every = on strings here case-insensitive, so "y" and
''' "Y" are treated alike.
''' </summary>
Public Class frmAvataxReconcilePostingDocuments
    Private gCountTotalRows As Integer
    Private gCountActualRow As Integer

    ''' <summary>
    ''' This acts only after the menu action and only for users with the "AvataxReconcile" permission. An
    ''' open form is just shown again.
    ''' </summary>
    Public Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If Not pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            ' Forms.Item raises an error when no form with this UID is open, and that error is
            ' what sends control into the Catch branch that builds the form.
            Try
                ' The permission check comes before the form lookup, so a user without the
                ' permission cannot get an already open form shown again either.
                If Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxReconcile") = False Then
                    HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Exit Sub
                End If

                oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
                oForm.Visible = True
            Catch
                Try
                    ' Loads the form layout from the named XML resource. If the form still cannot
                    ' be found afterwards, the method returns without building anything.
                    GlobalFunctions.LoadXmlObject("VALRABEX_AvaTaxReconcilePostingDocuments")
                    Try
                        oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' "dtBP" receives the business partners picked in the CFL_BP list and is read
                    ' by GetFilteredBPs. It starts empty, so no partner filter applies until a
                    ' choice is made.
                    oForm.DataSources.DataTables.Add("dtBP")

                    Dim dt As SAPbouiCOM.DataTable
                    dt = oForm.DataSources.DataTables.Item("dt")

                    ' The filter table needs exactly one row, because every read and write of "dt"
                    ' elsewhere uses row 0.
                    dt.Rows.Add(1)

                    ' The defaults are: no forced reposting, and payment status "A", which adds no
                    ' payment filter in SetWhereFilter. Invoices and credit notes are on, both
                    ' canceled variants are off, and the tax-code and state filters are both on.
                    dt.SetValue("chkRePost", 0, "N")
                    dt.SetValue("payStatus", 0, "A")
                    ' Down payments are preselected only when the down-payment setting is on.
                    ' PostThread ends the run at a down payment row when that setting is off.
                    dt.SetValue("chkODPI", 0, IIf(AvataxSettings.CalcInARDPenabled, "Y", "N"))
                    dt.SetValue("chkORIN", 0, "Y")
                    dt.SetValue("chkOINV", 0, "Y")
                    dt.SetValue("chkORINC", 0, "N")
                    dt.SetValue("chkOINVC", 0, "N")
                    dt.SetValue("withAvataxCode", 0, "Y")
                    dt.SetValue("withAvataxState", 0, "Y")

                    ' A "working" value of 0 means no thread run is active. The three worker
                    ' methods set it to 1, and both Stop and ThreadStopButtons set it back to 0.
                    dt.SetValue("working", 0, 0)
                    dt.SetValue("cmpnycode", 0, AvataxSettings.CompanyCode)
                    ' LoadSapDocuments substitutes this "DocNum" value into each document SELECT
                    ' resource through String.Format.
                    dt.SetValue("docCode", 0, "DocNum")
                    ' The commit mode is stored trimmed and uppercased. PostThread uppercases it
                    ' again before handing it to TaxBiz.
                    dt.SetValue("commit", 0, AvataxSettings.PostAsCommittedOrUncommitted.Trim.ToUpper)

                    ' The group combo is filled by ComboData with the "C" argument. The selected
                    ' code later reaches SetWhereFilter through the "bpgroup" field.
                    ComboData.LoadBPGroups(oForm.Items.Item("cmbbpgrp").Specific, "C")

                    oForm.Items.Item("btnChkAll").TextStyle = BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("btnCleAll").TextStyle = BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("btnChkUncm").TextStyle = BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("btnChkNF").TextStyle = BoTextStyle.ts_UNDERLINE

                    ' FormatGrid is called only on this creation path, so "dtdata" and its columns
                    ' are added once for each new form.
                    FormatGrid()

                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the "dtdata" table behind the grid, defines its columns, binds it, and sets display
    ''' options, all while the form is frozen. Each column name is also the grid title and the key
    ''' that every other method uses with GetValue and SetValue, so renaming a column here means
    ''' changing every lookup of it.
    ''' </summary>
    Private Sub FormatGrid()
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid
            Dim oDt As SAPbouiCOM.DataTable
            Dim oItm As SAPbouiCOM.Item

            oItm = oForm.Items.Item("grid")

            oGrid = oItm.Specific
            oDt = oForm.DataSources.DataTables.Add("dtdata")

            ' "Sel" holds "Y" or "N". It is the column the user can tick, and every batch action
            ' works on the rows where it is "Y".
            oDt.Columns.Add("Sel", BoFieldsType.ft_AlphaNumeric, 1) 'checkbox selection

            ' GetAvataxDocuments writes "Yes" or "Not found" here. The selection buttons and
            ' PostThread compare against exactly those texts.
            oDt.Columns.Add("Exists in Avatax", BoFieldsType.ft_AlphaNumeric, 100)
            oDt.Columns.Add("Commit status", BoFieldsType.ft_AlphaNumeric, 10)

            ' The two match columns are one-character check boxes. GetAvataxDocuments writes them
            ' only as blank or "Y".
            oDt.Columns.Add("Tax match", BoFieldsType.ft_AlphaNumeric, 1)
            oDt.Columns.Add("Total match", BoFieldsType.ft_AlphaNumeric, 1)
            oDt.Columns.Add("Payment status", BoFieldsType.ft_AlphaNumeric, 30)

            ' "Post Result" holds at most 254 characters. PostThread and CommitThread cut longer
            ' messages to 250 characters before writing them here.
            oDt.Columns.Add("Post Result", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP DocType", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP DocEntry", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP DocNum", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP DocDate", BoFieldsType.ft_Date, 254)
            oDt.Columns.Add("Payment Date", BoFieldsType.ft_Date, 254)
            oDt.Columns.Add("SAP CustRefNo", BoFieldsType.ft_AlphaNumeric, 254)

            oDt.Columns.Add("SAP BP", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP BP Name", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("State", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Country", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("SAP ShipTo", BoFieldsType.ft_AlphaNumeric, 254)
            ' These Float columns hold the SAP amounts from the query. GetAvataxDocuments compares
            ' "SAP Tax" and "SAP Total" with the Avatax figures kept in "Total Tax" and "Total
            ' Amount".
            oDt.Columns.Add("SAP Tax", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("SAP Discount", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("SAP Total", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("SAP Payment", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("User", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Workstation", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Source", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Sales Person", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Owner", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("CountLines", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("DocCode", BoFieldsType.ft_AlphaNumeric, 254)

            ' The columns from "DocType" through "Total Tax" are filled only from the Avatax audit
            ' response. The columns prefixed "SAP" come from the SAP query.
            oDt.Columns.Add("DocType", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("DocDate", BoFieldsType.ft_Date, 254)
            oDt.Columns.Add("Taxable", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("Discount", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("Exempt", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("Total Amount", BoFieldsType.ft_Float, 254)
            oDt.Columns.Add("Total Tax", BoFieldsType.ft_Float, 254)

            ' The base-document type and entry are filled only when base and document line counts
            ' agree. Otherwise only "Base Doc. Inf." receives a note.
            oDt.Columns.Add("BaseDocType", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("BaseDocEntry", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Base Doc. Inf.", BoFieldsType.ft_AlphaNumeric, 254)
            oDt.Columns.Add("Canceled", BoFieldsType.ft_AlphaNumeric, 254)

            ' Binding creates the grid columns from the table, under the same names. "RowsHeader"
            ' is the grid's own row-header column, which is hidden here.
            oGrid.DataTable = oDt

            oGrid.Columns.Item("RowsHeader").Visible = False
            oGrid.Columns.Item("Taxable").RightJustified = True
            oGrid.Columns.Item("Discount").RightJustified = True
            oGrid.Columns.Item("Exempt").RightJustified = True
            oGrid.Columns.Item("Total Amount").RightJustified = True
            oGrid.Columns.Item("Total Tax").RightJustified = True

            oGrid.Columns.Item("SAP Total").RightJustified = True
            oGrid.Columns.Item("SAP Tax").RightJustified = True
            oGrid.Columns.Item("SAP Discount").RightJustified = True

            oGrid.Columns.Item("Sel").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Tax match").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Total match").Type = BoGridColumnType.gct_CheckBox

            oGrid.Columns.Item("Post Result").Width = 200


            ' Because the titles are sortable, a grid row index can differ from the data table row
            ' index. Event_MatrixLinkPressed therefore converts with GetDataTableRowIndex before
            ' reading row values.
            oGrid.Columns.Item("Sel").TitleObject.Sortable = True

            oGrid.Columns.Item("Exists in Avatax").TitleObject.Sortable = True
            oGrid.Columns.Item("Commit status").TitleObject.Sortable = True

            oGrid.Columns.Item("Tax match").TitleObject.Sortable = True
            oGrid.Columns.Item("Total match").TitleObject.Sortable = True
            oGrid.Columns.Item("Post Result").TitleObject.Sortable = True
            oGrid.Columns.Item("Payment status").TitleObject.Sortable = True

            oGrid.Columns.Item("Payment Date").TitleObject.Sortable = True

            oGrid.Columns.Item("SAP DocDate").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP DocType").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP DocEntry").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP DocNum").TitleObject.Sortable = True

            oGrid.Columns.Item("SAP BP").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP BP Name").TitleObject.Sortable = True
            oGrid.Columns.Item("State").TitleObject.Sortable = True
            oGrid.Columns.Item("Country").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP ShipTo").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP Tax").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP Discount").TitleObject.Sortable = True
            oGrid.Columns.Item("SAP Total").TitleObject.Sortable = True
            oGrid.Columns.Item("User").TitleObject.Sortable = True
            oGrid.Columns.Item("Workstation").TitleObject.Sortable = True
            oGrid.Columns.Item("Source").TitleObject.Sortable = True
            oGrid.Columns.Item("Sales Person").TitleObject.Sortable = True
            oGrid.Columns.Item("Owner").TitleObject.Sortable = True
            oGrid.Columns.Item("CountLines").TitleObject.Sortable = True
            oGrid.Columns.Item("DocCode").TitleObject.Sortable = True

            oGrid.Columns.Item("DocType").TitleObject.Sortable = True
            oGrid.Columns.Item("DocDate").TitleObject.Sortable = True
            oGrid.Columns.Item("Taxable").TitleObject.Sortable = True
            oGrid.Columns.Item("Discount").TitleObject.Sortable = True
            oGrid.Columns.Item("Exempt").TitleObject.Sortable = True
            oGrid.Columns.Item("Total Amount").TitleObject.Sortable = True
            oGrid.Columns.Item("Total Tax").TitleObject.Sortable = True

            oGrid.Columns.Item("BaseDocType").TitleObject.Sortable = True
            oGrid.Columns.Item("BaseDocEntry").TitleObject.Sortable = True
            oGrid.Columns.Item("Base Doc. Inf.").TitleObject.Sortable = True
            oGrid.Columns.Item("Canceled").TitleObject.Sortable = True


            ' These are the starting link types. For the two DocEntry columns,
            ' Event_MatrixLinkPressed replaces the type per clicked row, based on that row's
            ' document type, before the link opens.
            DirectCast(oGrid.Columns.Item("SAP BP"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
            DirectCast(oGrid.Columns.Item("SAP DocEntry"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"
            DirectCast(oGrid.Columns.Item("BaseDocEntry"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"

            ' Every column is locked first and then only "Sel" is unlocked. The check box is
            ' therefore the only cell the user can change.
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
            oGrid.Columns.Item("Sel").Editable = True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the form's item events to the three handlers by event type and ignores all other
    ''' types. An exception escaping a handler is logged here.
    ''' </summary>
    Public Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Event_MatrixLinkPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)

            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to button presses. The three Avatax operations are started on separate threads, while
    ''' loading and the selection buttons work directly on the UI thread.
    ''' </summary>
    Private Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            ' Button logic runs only in the after-action phase, so the press has completed before
            ' any work starts.
            If pVal.BeforeAction = True Then
                Exit Sub
            End If

            Dim oDt As SAPbouiCOM.DataTable
            Dim i As Integer

            Select Case pVal.ItemUID
                ' Loading builds and runs the SQL on the calling thread. Its status message is
                ' shown first, so it is visible while the form is frozen.
                Case "btnLoadSap"
                    AvataxCommonBiz.SetStatusBarMessage("Loading SAP documents", "warning", "Event_ItemPressed", True, False)
                    LoadSapDocuments()
                Case "btnGetTax"
                    AvataxCommonBiz.SetStatusBarMessage("Quering and matching data from Avatax. Wait please", "warning", "Event_ItemPressed", True, False)
                    ' The new thread reads and writes the same form tables as the UI. It disables
                    ' the action buttons itself through LockButtons once it starts.
                    Dim thr As New System.Threading.Thread(AddressOf GetAvataxDocuments)
                    thr.Start()
                Case "btnPost"
                    ' MessageBox returns the 1-based number of the pressed button, so 1 is "Yes".
                    ' Any other answer cancels without starting a thread.
                    If HandleSAPB1.SBO_Application.MessageBox("Confirm to upload selected documents?", 1, "Yes", "No", "") <> 1 Then
                        Exit Sub
                    End If

                    Dim thrPost As New System.Threading.Thread(AddressOf PostThread)
                    thrPost.Start()
                Case "btnCommit"
                    If HandleSAPB1.SBO_Application.MessageBox("Confirm to commit selected documents?", 1, "Yes", "No", "") <> 1 Then
                        Exit Sub
                    End If
                    Dim thrCommit As New System.Threading.Thread(AddressOf CommitThread)
                    thrCommit.Start()
                Case "btnChkAll"
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    oDt = oForm.DataSources.DataTables.Item("dtdata")
                    ' Freezing suspends drawing, so the grid repaints once after all rows change
                    ' rather than after each SetValue.
                    oForm.Freeze(True)
                    For i = 0 To oDt.Rows.Count - 1
                        oDt.SetValue("Sel", i, "Y")
                    Next
                    oForm.Freeze(False)
                Case "btnCleAll"
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    oDt = oForm.DataSources.DataTables.Item("dtdata")
                    oForm.Freeze(True)
                    For i = 0 To oDt.Rows.Count - 1
                        oDt.SetValue("Sel", i, "N")
                    Next
                    oForm.Freeze(False)
                Case "btnChkNF"
                    ' Selects exactly the rows the last query marked "Not found" and clears all
                    ' others. Rows never queried have a blank status and are cleared too.
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    oDt = oForm.DataSources.DataTables.Item("dtdata")
                    oForm.Freeze(True)
                    For i = 0 To oDt.Rows.Count - 1

                        If oDt.GetValue("Exists in Avatax", i).ToString = "Not found" Then
                            oDt.SetValue("Sel", i, "Y")
                        Else
                            oDt.SetValue("Sel", i, "N")
                        End If

                    Next
                    oForm.Freeze(False)
                Case "btnChkUncm"
                    ' Selects rows whose commit status text is "Saved" and clears the rest. That
                    ' text comes from the ToString of the response status written by
                    ' GetAvataxDocuments.
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    oDt = oForm.DataSources.DataTables.Item("dtdata")
                    oForm.Freeze(True)
                    For i = 0 To oDt.Rows.Count - 1
                        If oDt.GetValue("Commit status", i).ToString = "Saved" Then
                            oDt.SetValue("Sel", i, "Y")
                        Else
                            oDt.SetValue("Sel", i, "N")
                        End If
                    Next
                    oForm.Freeze(False)
                Case "btnStop"
                    ' Stop only clears the shared flag. A running thread sees the change at its
                    ' next row check, so the document in progress finishes first.
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    oDt = oForm.DataSources.DataTables.Item("dt")
                    oDt.SetValue("working", 0, 0)
            End Select

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' One grid column mixes several document types, so the link target is set per row just before
    ''' SAP follows the link. This happens only in the before-action phase.
    ''' </summary>
    Private Sub Event_MatrixLinkPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.ItemUID = "grid" And pVal.BeforeAction = True Then
                If pVal.ColUID = "SAP DocEntry" Or pVal.ColUID = "BaseDocEntry" Then
                    Dim oGrid As SAPbouiCOM.Grid
                    Dim oLink As SAPbouiCOM.EditTextColumn
                    Dim docType As String

                    ' The grid is taken from the form and item named in the event.
                    oGrid = HandleSAPB1.SBO_Application.Forms.Item(FormUID).Items.Item(pVal.ItemUID).Specific

                    If pVal.ColUID = "SAP DocEntry" Then

                        oLink = oGrid.Columns.Item("SAP DocEntry")
                        ' GetDataTableRowIndex turns the clicked grid row into the table row,
                        ' which matters once the grid has been sorted.
                        docType = oGrid.DataTable.GetValue("SAP DocType", oGrid.GetDataTableRowIndex(pVal.Row)).ToString.ToLower

                        ' Canceled variants open the same object type as their normal documents. A
                        ' type not listed keeps whatever link type the column had last, starting
                        ' from the FormatGrid default.
                        If docType = "salesinvoice" Then
                            oLink.LinkedObjectType = "13"
                        ElseIf docType = "salesinvoicedraft" Then
                            oLink.LinkedObjectType = "112"
                        ElseIf docType = "cancelinvoice" Then
                            oLink.LinkedObjectType = "13"
                        ElseIf docType = "returninvoice" Then
                            oLink.LinkedObjectType = "14"
                        ElseIf docType = "cancelreturninvoice" Then
                            oLink.LinkedObjectType = "14"
                        ElseIf docType = "downpaymentinvoice" Then
                            oLink.LinkedObjectType = "203"

                        End If
                    Else
                        ' Base document types are matched against the lowercased text from the SAP
                        ' query. "BaseDocType" is blank for rows whose line counts differed, so no
                        ' type is set for them.
                        oLink = oGrid.Columns.Item("BaseDocEntry")
                        docType = oGrid.DataTable.GetValue("BaseDocType", oGrid.GetDataTableRowIndex(pVal.Row)).ToString.ToLower
                        If docType = "sales order" Then
                            oLink.LinkedObjectType = "17"
                        ElseIf docType = "sales quotation" Then
                            oLink.LinkedObjectType = "23"
                        ElseIf docType = "delivery" Then
                            oLink.LinkedObjectType = "15"
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' After a choose-from-list closes, copies the chosen partners into "dtBP" and writes a display
    ''' label into the "bp" field of "dt".
    ''' </summary>
    Private Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try

            If pVal.BeforeAction = False Then

                Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                Dim cflId As String
                Dim oForm As SAPbouiCOM.Form
                Dim odt As SAPbouiCOM.DataTable

                oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                ' The item event object also carries the choose-from-list data, so it is read
                ' through that interface.
                oCFLEvento = pVal
                cflId = oCFLEvento.ChooseFromListUID

                Dim oCFL As SAPbouiCOM.ChooseFromList
                oCFL = oForm.ChooseFromLists.Item(cflId)

                odt = oCFLEvento.SelectedObjects

                ' Nothing here means no selection came back, and the earlier partner choice stays
                ' in place.
                If IsNothing(odt) = True Then
                    Exit Sub
                End If

                If cflId = "CFL_BP" Then

                    ' CopyFrom replaces the content of "dtBP", so a new choice replaces the
                    ' earlier list rather than adding to it.
                    oForm.DataSources.DataTables.Item("dtBP").CopyFrom(odt)

                    ' GetFilteredBPs checks this "bp" text first, so clearing the field turns the
                    ' partner filter off even while "dtBP" still holds rows. Example: three
                    ' partners picked gives "Multiple selection", and one gives its CardName.
                    If odt.Rows.Count > 1 Then
                        oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, "Multiple selection")
                    ElseIf odt.Rows.Count = 1 Then
                        oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, odt.GetValue("CardName", 0))
                    End If

                End If

            End If


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    'METHOD TO RETREIVE SAP DOCUMENTS AND SHOW THEM INTO THE GRID
    Private Sub LoadSapDocuments()
        ' Builds one SQL statement: a prefix resource, then one SELECT per checked document type
        ' joined by UNION ALL, each followed by its own WHERE additions, then a closing resource.
        ' The result replaces the grid rows.
        Dim sqlStr As String = ""
        Dim dt, dtdata As SAPbouiCOM.DataTable
        Dim i As Integer
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oRs As SAPbobsCOM.Recordset
        Dim addUnion As Boolean = False

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
            oForm.Freeze(True)

            dtdata = oForm.DataSources.DataTables.Item("dtdata")
            dt = oForm.DataSources.DataTables.Item("dt")

            ' This value fills the {0} placeholder of each document SELECT resource.
            Dim docCode As String = dt.GetValue("docCode", 0)

            ' When no document type is checked, the method stops here. The Finally block still
            ' unfreezes the form.
            If dt.GetValue("chkODPI", 0) <> "Y" And dt.GetValue("chkORIN", 0) <> "Y" And dt.GetValue("chkOINV", 0) <> "Y" And dt.GetValue("chkOINVC", 0) <> "Y" And dt.GetValue("chkORINC", 0) <> "Y" Then
                HandleSAPB1.SBO_Application.SetStatusBarMessage("Select a SAP document type to load", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If


            ' The partner list is built once and reused for every SELECT block.
            Dim filteredBPs As String = GetFilteredBPs()

            ' The recordset comes from the DI API company object, separate from the UI data tables
            ' it later fills.
            oRs = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sqlStr = GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments01")


            ' addUnion records whether a SELECT is already present, so " UNION ALL " goes between
            ' blocks and never before the first. Example: with invoices and down payments checked,
            ' the text becomes invoice SELECT and its filters, UNION ALL, then down payment SELECT
            ' and its filters.
            If dt.GetValue("chkOINV", 0) = "Y" Then

                addUnion = True
                sqlStr += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments02"), docCode)

                SetWhereFilter(sqlStr, filteredBPs, dt, "OINV", "INV1")

            End If

            If dt.GetValue("chkORIN", 0) = "Y" Then

                If addUnion = True Then
                    sqlStr += " UNION ALL "
                End If
                addUnion = True
                sqlStr += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments03"), docCode)

                SetWhereFilter(sqlStr, filteredBPs, dt, "ORIN", "RIN1")

            End If

            If dt.GetValue("chkODPI", 0) = "Y" Then

                If addUnion = True Then
                    sqlStr += " UNION ALL "
                End If
                addUnion = True
                sqlStr += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments04"), docCode) + " "

                SetWhereFilter(sqlStr, filteredBPs, dt, "ODPI", "DPI1")
            End If

            ' The canceled-invoice block uses the same header and line tables as normal invoices
            ' but its own SELECT resource. The canceled credit-note block below reuses the
            ' credit-note tables in the same way.
            If dt.GetValue("chkOINVC", 0) = "Y" Then

                If addUnion = True Then
                    sqlStr += " UNION ALL "
                End If
                addUnion = True
                sqlStr += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments11"), docCode)

                SetWhereFilter(sqlStr, filteredBPs, dt, "OINV", "INV1")

            End If

            If dt.GetValue("chkORINC", 0) = "Y" Then

                If addUnion = True Then
                    sqlStr += " UNION ALL "
                End If
                addUnion = True
                sqlStr += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments15"), docCode)

                SetWhereFilter(sqlStr, filteredBPs, dt, "ORIN", "RIN1")

            End If

            ' The closing fragment is added once, after all document blocks.
            sqlStr += GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments05")

            oRs.DoQuery(sqlStr)
            ' Old rows are cleared only after DoQuery succeeds, so a query that throws leaves the
            ' earlier grid content in place.
            dtdata.Rows.Clear()
            i = 0
            ' Each record adds one row at index i. Because the table was just cleared, i always
            ' equals the row just added.
            Do While oRs.EoF = False
                dtdata.Rows.Add(1)
                dtdata.SetValue("SAP DocType", i, oRs.Fields.Item("DocType").Value)
                dtdata.SetValue("SAP DocEntry", i, oRs.Fields.Item("DocEntry").Value)
                dtdata.SetValue("SAP DocNum", i, oRs.Fields.Item("DocNum").Value)
                dtdata.SetValue("SAP DocDate", i, oRs.Fields.Item("DocDate").Value)
                dtdata.SetValue("SAP CustRefNo", i, oRs.Fields.Item("NumAtCard").Value)
                dtdata.SetValue("SAP BP", i, oRs.Fields.Item("CardCode").Value)
                dtdata.SetValue("SAP BP Name", i, oRs.Fields.Item("CardName").Value)
                dtdata.SetValue("SAP Discount", i, oRs.Fields.Item("DiscSum").Value)
                dtdata.SetValue("SAP Tax", i, oRs.Fields.Item("U_VALRABEX_TAXSATAX").Value)
                dtdata.SetValue("SAP Total", i, oRs.Fields.Item("DocTotal").Value)
                dtdata.SetValue("SAP Payment", i, oRs.Fields.Item("PaidToDate").Value)
                dtdata.SetValue("Payment status", i, oRs.Fields.Item("Payment Status").Value)
                dtdata.SetValue("State", i, oRs.Fields.Item("StateS").Value)
                dtdata.SetValue("Country", i, oRs.Fields.Item("CountryS").Value)
                dtdata.SetValue("SAP ShipTo", i, oRs.Fields.Item("ShipToCode").Value)

                ' Payment dates in the year 2000 or earlier leave the "Payment Date" cell blank.
                Dim paymentDate As DateTime = Convert.ToDateTime(oRs.Fields.Item("PaymentDate").Value)
                If paymentDate.Year > 2000 Then
                    dtdata.SetValue("Payment Date", i, oRs.Fields.Item("PaymentDate").Value)
                End If

                dtdata.SetValue("User", i, oRs.Fields.Item("USER_CODE").Value)
                dtdata.SetValue("Workstation", i, oRs.Fields.Item("Workstation").Value)
                dtdata.SetValue("Sales Person", i, oRs.Fields.Item("SlpName").Value)
                dtdata.SetValue("Owner", i, oRs.Fields.Item("Owner").Value)
                dtdata.SetValue("CountLines", i, oRs.Fields.Item("CountLines").Value)

                ' "N/A" stays for any DataSource code that is not listed below.
                dtdata.SetValue("Source", i, "N/A")
                Dim sourceCode As String = oRs.Fields.Item("DataSource").Value.ToString
                If sourceCode = "N" Then
                    dtdata.SetValue("Source", i, "Unknown")
                ElseIf sourceCode = "I" Then
                    dtdata.SetValue("Source", i, "Interface")
                ElseIf sourceCode = "U" Then
                    dtdata.SetValue("Source", i, "Upgrade")
                ElseIf sourceCode = "M" Then
                    dtdata.SetValue("Source", i, "Import")
                ElseIf sourceCode = "O" Then
                    dtdata.SetValue("Source", i, "DI API")
                ElseIf sourceCode = "A" Then
                    dtdata.SetValue("Source", i, "Auto Summary")
                ElseIf sourceCode = "D" Then
                    dtdata.SetValue("Source", i, "Restore Wizard")
                ElseIf sourceCode = "P" Then
                    dtdata.SetValue("Source", i, "Partner Implementation")
                ElseIf sourceCode = "T" Then
                    dtdata.SetValue("Source", i, "Year Transfer")
                End If

                ' When base and document line counts differ, no base fields are filled and only a
                ' note is written. A "Consolidated" value above 1 gives the multiple-base text,
                ' and any other value gives the partial-invoice text. Example: 3 base lines
                ' against 2 document lines with Consolidated 1 writes the partial-invoice note.
                If oRs.Fields.Item("BaseDocLineCount").Value <> oRs.Fields.Item("DocLineCount").Value Then
                    If oRs.Fields.Item("Consolidated").Value > 1 Then
                        dtdata.SetValue("Base Doc. Inf.", i, "Multiple Base Doc. Didn't do any comparison")
                    Else
                        dtdata.SetValue("Base Doc. Inf.", i, "Partial Invoice. Didn't do any comparison")
                    End If
                Else
                    dtdata.SetValue("BaseDocType", i, oRs.Fields.Item("BaseDocType").Value)
                    ' A BaseDocEntry of "0" leaves the cell blank, so no link arrow appears for
                    ' that row.
                    If oRs.Fields.Item("BaseDocEntry").Value <> "0" Then
                        dtdata.SetValue("BaseDocEntry", i, oRs.Fields.Item("BaseDocEntry").Value)
                    End If
                    dtdata.SetValue("Base Doc. Inf.", i, oRs.Fields.Item("BaseDocumentInformation").Value)
                End If

                ' "Canceled" is copied as the query returns it, for every row.
                dtdata.SetValue("Canceled", i, oRs.Fields.Item("Canceled").Value)
                oRs.MoveNext()
                i = i + 1
            Loop
            AvataxCommonBiz.SetStatusBarMessage("Loading completed", "success", "", False, False)

        Catch ex As Exception
            ' The full SQL text is logged before the exception, so a failing statement can be
            ' inspected.
            Logger.Log.Info(sqlStr)
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the WHERE fragments for one document block to sql, which is passed ByRef. headTable
    ''' and rowTable name the header and line tables the fragments refer to. If an exception occurs,
    ''' it is logged and sql keeps whatever was appended up to that point, and LoadSapDocuments
    ''' still runs it.
    ''' </summary>
    Private Sub SetWhereFilter(ByRef sql As String, bpfilter As String, dt As SAPbouiCOM.DataTable, headTable As String, rowTable As String)
        Try
            ' Dates are formatted with the "DateFormat" resource before insertion. A value IsDate
            ' rejects, such as an empty field, adds no filter.
            If IsDate(dt.GetValue("posDFrom", 0)) Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments06"), Format(dt.GetValue("posDFrom", 0), GlobalObjects.DbRes.GetString("DateFormat")), headTable)
            End If

            If IsDate(dt.GetValue("posDTo", 0)) Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments07"), Format(dt.GetValue("posDTo", 0), GlobalObjects.DbRes.GetString("DateFormat")), headTable)
            End If

            If IsDate(dt.GetValue("delDFrom", 0)) Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments08"), Format(dt.GetValue("delDFrom", 0), GlobalObjects.DbRes.GetString("DateFormat")), headTable)
            End If

            If IsDate(dt.GetValue("delDTo", 0)) Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments09"), Format(dt.GetValue("delDTo", 0), GlobalObjects.DbRes.GetString("DateFormat")), headTable)
            End If

            ' bpfilter is the quoted, comma-separated code list from GetFilteredBPs. An empty
            ' string adds no partner filter.
            If bpfilter.Length > 0 Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments10"), bpfilter)
            End If

            ' The group code is inserted as numeric text into the "WhereFilterNum" fragment for
            ' the "GroupCode" field of OCRD.
            If dt.GetValue("bpgroup", 0).ToString.Trim <> "" Then
                sql += String.Format(GlobalObjects.DbRes.GetString("WhereFilterNum"), "OCRD", "GroupCode", dt.GetValue("bpgroup", 0).ToString.Trim)
            End If

            ' "A" stands for all payment states. Any value other than F, P or U also adds nothing.
            If dt.GetValue("payStatus", 0).ToString.Trim <> "A" Then

                Select Case dt.GetValue("payStatus", 0).ToString.Trim
                    Case "F"
                        sql += String.Format(GlobalObjects.DbRes.GetString("WhereFilterFullyPaid"), headTable)
                    Case "P"
                        sql += String.Format(GlobalObjects.DbRes.GetString("WhereFilterPartiallyPaid"), headTable)
                    Case "U"
                        sql += String.Format(GlobalObjects.DbRes.GetString("WhereFilterUnpaid"), headTable)
                End Select
            End If

            Dim taxCode As String

            ' This is the tax code used by the next two filters: the external code in Tax3rdParty
            ' mode, and the regular Avatax code in every other mode.
            Select Case AvataxSettings.AvataxMode
                Case AvataxSettings.AvataxModeType.Tax3rdParty
                    taxCode = AvataxSettings.ExternalTaxCode
                Case Else
                    taxCode = AvataxSettings.AvataxTaxCode
            End Select

            ' Only the US and GB localizations have a tax-code fragment. For any other
            ' localization, a "Y" here adds no filter.
            If dt.GetValue("withAvataxCode", 0) = "Y" Then
                Select Case Globals.SapCompanyLocalization
                    Case Globals.CompanyLocalization.LocUS
                        sql += String.Format(GlobalObjects.DbRes.GetString("ReconcileFilterTaxCodeUS"), taxCode, headTable, rowTable)
                    Case Globals.CompanyLocalization.LocGB
                        sql += String.Format(GlobalObjects.DbRes.GetString("ReconcileFilterTaxCodeGB"), taxCode, headTable, rowTable)
                End Select
            End If

            ' The state filter uses a single fragment for every localization and receives the same
            ' tax code and tables.
            If dt.GetValue("withAvataxState", 0) = "Y" Then
                sql += String.Format(GlobalObjects.DbRes.GetString("frmAvataxReconcilePostingDocuments14"), taxCode, headTable, rowTable)
            End If

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chosen partner codes as a quoted SQL list, or an empty string when there is no
    ''' partner filter or an error occurs.
    ''' </summary>
    Private Function GetFilteredBPs() As String
        Dim filteredBPs As String = ""
        Try
            Dim filteredBPsDt As SAPbouiCOM.DataTable
            Dim filteredBPsFrm As SAPbouiCOM.Form

            filteredBPsFrm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
            ' An empty "bp" label means no partner filter, whatever "dtBP" still contains.
            If filteredBPsFrm.DataSources.DataTables.Item("dt").GetValue("bp", 0).ToString.Trim = "" Then
                Return ""
            End If

            filteredBPsDt = filteredBPsFrm.DataSources.DataTables.Item("dtBP")

            If filteredBPsDt.Rows.Count > 0 Then
                For i As Integer = 0 To filteredBPsDt.Rows.Count - 1
                    ' Single quotes inside a code are doubled, so O'HARA becomes 'O''HARA'. Each
                    ' code is followed by ", ".
                    filteredBPs += "'" & Replace(CStr(filteredBPsDt.GetValue("CardCode", i)), "'", "''") & "', "
                Next

                ' The last two characters are dropped. Example: "'C1', 'C2', " becomes "'C1',
                ' 'C2'". With zero rows the loop is skipped and an empty string is returned.
                filteredBPs = filteredBPs.Substring(0, filteredBPs.Length - 2)
            End If

            Return filteredBPs
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' On an error the partner filter is dropped rather than stopping the load.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Disables every action button and the item "2", and enables only Stop, while a thread runs.
    ''' ThreadStopButtons reverses exactly this set. With no Try block, any error reaches the
    ''' calling thread's handler.
    ''' </summary>
    Private Sub LockButtons()
        Dim oForm As SAPbouiCOM.Form

        oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")

        oForm.Items.Item("btnGetTax").Enabled = False
        oForm.Items.Item("btnPost").Enabled = False
        oForm.Items.Item("2").Enabled = False
        oForm.Items.Item("btnLoadSap").Enabled = False
        oForm.Items.Item("btnStop").Enabled = True

        oForm.Items.Item("btnChkAll").Enabled = False
        oForm.Items.Item("btnCleAll").Enabled = False
        oForm.Items.Item("btnCommit").Enabled = False
        oForm.Items.Item("btnChkUncm").Enabled = False
        oForm.Items.Item("btnChkNF").Enabled = False

    End Sub

    'METHOD TO GET DATA FROM AVATAX (QUERY COMMITD)
    Private Sub GetAvataxDocuments()
        ' Queries Avatax for each selected row on a worker thread. It writes whether the document
        ' exists, its type, date, commit status and totals, and sets the two match check boxes.
        Dim odtdata, odt As SAPbouiCOM.DataTable
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim i As Integer
        Dim selectedDocCount As Integer = 0
        Dim queriedDocCount As Integer = 0

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")

            Dim lblStatus As SAPbouiCOM.StaticText = oForm.Items.Item("lblstatus").Specific

            odtdata = oForm.DataSources.DataTables.Item("dtdata")
            odt = oForm.DataSources.DataTables.Item("dt")

            ' The flag is raised before the buttons lock, so a Stop press during the run is seen
            ' by the loop check.
            odt.SetValue("working", 0, 1)

            LockButtons()

            Dim cmpnycode As String = odt.GetValue("cmpnycode", 0).ToString()

            ' Exit Sub inside Try still runs Finally, which unfreezes the form and unlocks the
            ' buttons.
            If cmpnycode.Trim = "" Then
                AvataxCommonBiz.SetStatusBarMessage("Company code field is empty", "error", "GetAvataxDocuments", False, False)
                Exit Sub
            End If

            'GETTING COUNT OF DOCS SELECTED
            For i = 0 To odtdata.Rows.Count - 1
                ' Selected rows are counted first, so the label can show "n of m" with a fixed m.
                If odtdata.GetValue("Sel", i) = "Y" Then
                    selectedDocCount += 1
                End If
            Next

            ' If the client cannot be created, the run ends without touching the grid, and Finally
            ' unlocks the buttons.
            Dim result = AvataxCommon.AvataxClientGet()

            If result.succeed = False Then
                Exit Sub
            End If

            Dim avaClient = DirectCast(result.returnObject, Avalara.AvaTax.RestClient.AvaTaxClient)

            For i = 0 To odtdata.Rows.Count - 1

                ' The flag is checked for every row, selected or not, so Stop takes effect within
                ' one row.
                If odt.GetValue("working", 0) = 0 Then
                    ThreadStopButtons()
                    Exit Sub
                End If

                If odtdata.GetValue("Sel", i) = "Y" Then
                    Dim docCode As String

                    queriedDocCount += 1

                    ' Example for DocNum 1500: "cancelinvoice" queries "C1500" as a SalesInvoice,
                    ' "returninvoice" queries "1500" as a ReturnInvoice, "cancelreturninvoice"
                    ' queries "C1500" as a ReturnInvoice, and "downpaymentinvoice" queries
                    ' "DP1500".
                    docCode = odtdata.GetValue("SAP DocNum", i).ToString
                    Dim docType As Avalara.AvaTax.RestClient.DocumentType = Avalara.AvaTax.RestClient.DocumentType.SalesInvoice
                    lblStatus.Caption = "Querying document " & docCode & ". " & queriedDocCount & " of " & selectedDocCount

                    Select Case odtdata.GetValue("SAP DocType", i).ToString.ToLower
                        Case "cancelinvoice"
                            docCode = "C" & docCode
                        Case "downpaymentinvoice"
                            docCode = "DP" & docCode
                        Case "returninvoice"
                            docType = Avalara.AvaTax.RestClient.DocumentType.ReturnInvoice
                        Case "cancelreturninvoice"
                            docType = Avalara.AvaTax.RestClient.DocumentType.ReturnInvoice
                            docCode = "C" & docCode
                    End Select

                    ' The freeze is released after the If block at the end of each iteration.
                    ' Finally also releases it if an exception occurs mid-row.
                    oForm.Freeze(True)
                    odtdata.SetValue("Tax match", i, "")
                    odtdata.SetValue("Total match", i, "")

                    ' The call returns a FunctionResult. On success, its returnObject holds the
                    ' audit model read below.
                    result = TaxBiz.AuditDocument(cmpnycode, docCode, docType, avaClient)

                    If result.succeed = True Then
                        odtdata.SetValue("Exists in Avatax", i, "Found")
                        Dim auditTransaction As Avalara.AvaTax.RestClient.AuditTransactionModel = result.returnObject
                        odtdata.SetValue("DocType", i, auditTransaction.original.response.type.ToString)
                        odtdata.SetValue("DocDate", i, auditTransaction.original.response.date)
                        odtdata.SetValue("Commit status", i, auditTransaction.original.response.status.ToString)

                        ' Decimal amounts from the response are converted to Double to fit the
                        ' Float columns.
                        odtdata.SetValue("Taxable", i, Convert.ToDouble(auditTransaction.original.response.totalTaxable))
                        odtdata.SetValue("Discount", i, Convert.ToDouble(auditTransaction.original.response.totalDiscount))
                        odtdata.SetValue("Exempt", i, Convert.ToDouble(auditTransaction.original.response.totalExempt))
                        odtdata.SetValue("Total Tax", i, Convert.ToDouble(auditTransaction.original.response.totalTax))

                        ' The Avatax total is made comparable with "SAP Total" as totalAmount
                        ' minus totalDiscount plus totalTax. Example: 200 − 20 + 14.4 gives 194.4.
                        odtdata.SetValue("Total Amount", i, Convert.ToDouble(auditTransaction.original.response.totalAmount) - Convert.ToDouble(auditTransaction.original.response.totalDiscount) + Convert.ToDouble(auditTransaction.original.response.totalTax))

                        ' The SAP values are read back as Decimal from the Float columns for the
                        ' comparisons below.
                        Dim sapTotal As Decimal = CDec(odtdata.GetValue("SAP Total", i))
                        Dim sapTax As Decimal = CDec(odtdata.GetValue("SAP Tax", i))

                        ' The comparison is exact, with no rounding tolerance, so a difference of
                        ' 0.01 leaves the box unchecked. The match columns are cleared before the
                        ' query and set only to "Y" here.
                        If odtdata.GetValue("Total Tax", i) = sapTax Then
                            odtdata.SetValue("Tax match", i, "Y")
                        End If

                        If odtdata.GetValue("Total Amount", i) = sapTotal Then
                            odtdata.SetValue("Total match", i, "Y")
                        End If

                        ' The "Found" written above is replaced here, so a successful row ends as
                        ' "Yes", which is the value PostThread and the other checks test.
                        odtdata.SetValue("Exists in Avatax", i, "Yes")
                    Else
                        ' Any failed AuditDocument call gives "Not found", whatever the cause. The
                        ' btnChkNF button then selects these rows.
                        odtdata.SetValue("Exists in Avatax", i, "Not found")
                    End If
                End If
                oForm.Freeze(False)
            Next

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm?.Freeze(False)
            ThreadStopButtons()
        End Try
    End Sub

    ''' <summary>
    ''' Ends a thread run: clears "working", re-enables what LockButtons disabled, disables Stop,
    ''' and empties the status label. It is called from the stop checks and again from each thread's
    ''' Finally, and a second call simply sets the same state again.
    ''' </summary>
    Private Sub ThreadStopButtons()
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_RCP")
            oForm.DataSources.DataTables.Item("dt").SetValue("working", 0, 0)

            oForm.Items.Item("btnGetTax").Enabled = True
            oForm.Items.Item("btnPost").Enabled = True
            oForm.Items.Item("2").Enabled = True
            oForm.Items.Item("btnLoadSap").Enabled = True
            oForm.Items.Item("btnStop").Enabled = False

            oForm.Items.Item("btnChkAll").Enabled = True
            oForm.Items.Item("btnCleAll").Enabled = True
            oForm.Items.Item("btnCommit").Enabled = True
            oForm.Items.Item("btnChkUncm").Enabled = True
            oForm.Items.Item("btnChkNF").Enabled = True

            oForm.Items.Item("lblstatus").Specific.Caption = ""

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Unfreezing here covers an exception raised while a worker thread had the form
            ' frozen.
            oForm?.Freeze(False)
        End Try
    End Sub

    'METHOD TO POST TRASACTIONS TO AVATAX
    Private Sub PostThread()
        ' Posts the selected rows to Avatax in two passes. The first pass reads grid rows into
        ' ReconcileLineModel items and writes a note for rows that already exist unless reposting
        ' is forced. The second pass adjusts or reconciles each collected document and writes the
        ' outcome into "Post Result".
        Dim oForm As SAPbouiCOM.Form
        Dim odtdata, odt As SAPbouiCOM.DataTable
        Dim i As Integer
        Dim docType As SAPbobsCOM.BoObjectTypes
        Dim cancel As Boolean
        Dim result As Valrabex.Common.FunctionResult
        Dim forceRepost As Boolean
        Dim usepaydat As Boolean

        Dim docsToPost = New List(Of ReconcileLineModel)

        Dim lblStatus As SAPbouiCOM.StaticText = Nothing

        Try
            ' The tables are taken from the active form rather than by UID, so this form has to be
            ' the active one when the thread starts.
            oForm = HandleSAPB1.SBO_Application.Forms.ActiveForm

            lblStatus = oForm.Items.Item("lblstatus").Specific

            odtdata = oForm.DataSources.DataTables.Item("dtdata")
            odt = oForm.DataSources.DataTables.Item("dt")

            odt.SetValue("working", 0, 1)
            ' The options are read once before the loop, so changing them during a run has no
            ' effect on it.
            forceRepost = odt.GetValue("chkRePost", 0) = "Y"
            usepaydat = odt.GetValue("usepaydat", 0) = "Y"
            Dim commit = odt.GetValue("commit", 0).ToString.ToUpper

            LockButtons()

            lblStatus.Caption = "Loading grid data"

            For i = 0 To odtdata.Rows.Count - 1

                If odt.GetValue("working", 0) = 0 Then
                    ThreadStopButtons()
                    Exit Sub
                End If

                If odtdata.GetValue("Sel", i) = "Y" Then

                    Dim line As New ReconcileLineModel
                    line.Index = i
                    line.SapDocTypeStr = odtdata.GetValue("SAP DocType", i).ToString.ToLower
                    line.TransactionCode = odtdata.GetValue("SAP DocNum", i).ToString
                    ' These are reset per row, so an unlisted type string leaves docType as
                    ' Nothing and cancel as False.
                    docType = Nothing : cancel = False
                    Select Case line.SapDocTypeStr
                        Case "salesinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oInvoices
                            cancel = False
                        Case "cancelinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oInvoices
                            cancel = True
                            ' TransactionCode gets the same "C" or "DP" prefixes as the query
                            ' step. DocumentCode below keeps the plain DocNum.
                            line.TransactionCode = "C" + line.TransactionCode
                        Case "returninvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oCreditNotes
                            cancel = False
                        Case "cancelreturninvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oCreditNotes
                            cancel = True
                        Case "downpaymentinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oDownPayments
                            cancel = False
                            line.TransactionCode = "DP" + line.TransactionCode

                            ' A down payment with the setting off ends the whole run at this row,
                            ' before anything has been posted. Later rows receive no result, and
                            ' Finally unlocks the buttons.
                            If Not AvataxSettings.CalcInARDPenabled Then
                                oForm.Freeze(True)
                                odtdata.SetValue("Post Result", i, "Enable Down Payments at settings.")
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                    End Select

                    line.SapDocEntry = odtdata.GetValue("SAP DocEntry", i)
                    line.DocumentCode = odtdata.GetValue("SAP DocNum", i)

                    ' Only "Yes" counts. Rows never queried have a blank cell and are handled as
                    ' new documents through ReconcileDocument.
                    line.ExistsInAvatax = odtdata.GetValue("Exists in Avatax", i) = "Yes"
                    line.CancelInvoice = cancel

                    line.SapDocType = docType

                    ' Existing documents get a note and are skipped unless "chkRePost" is "Y".
                    ' Forced ones go on to AdjustTransaction.
                    If line.ExistsInAvatax And Not forceRepost Then
                        oForm.Freeze(True)
                        odtdata.SetValue("Post Result", i, "Document exists in avatax, check the Force Reposting checkbox if required.")
                        oForm.Freeze(False)
                    Else
                        docsToPost.Add(line)
                    End If

                End If

            Next

            ' The warehouse cache is cleared and the freight cache reloaded before posting. A
            ' freight cache failure ends the run before any document is sent.
            Cache.CachedWarehousesClear()

            result = Valrabex.AvataxLogic.Data.FreightsCacheLoad()

            If result.succeed = False Then
                AvataxCommonBiz.SetStatusBarMessage(result.error, "error", "ReconcilePistThread", False, False)
                Exit Sub
            End If

            ' If the client cannot be created, the run ends with collected documents unposted and
            ' no result written for them.
            result = AvataxCommon.AvataxClientGet()

            If result.succeed = False Then
                Exit Sub
            End If

            Dim avaClient = DirectCast(result.returnObject, Avalara.AvaTax.RestClient.AvaTaxClient)
            Dim Totaldocs = docsToPost.Count
            ' processedDocs starts at 1, so the label names the document being processed. Example:
            ' "Processing document 1 of 3" is shown for the first.
            Dim processedDocs = 1

            For Each line In docsToPost

                If odt.GetValue("working", 0) = 0 Then
                    ThreadStopButtons()
                    Exit Sub
                End If

                lblStatus.Caption = "Processing document " & processedDocs & " of " & Totaldocs
                processedDocs += 1

                ' Documents that already exist are adjusted and new ones are reconciled. The
                ' commit mode, cancel flag and payment-date option are passed to both calls.
                If line.ExistsInAvatax Then
                    result = TaxBiz.AdjustTransaction(line.SapDocEntry, line.SapDocType, line.DocumentCode, True, commit, line.CancelInvoice, usepaydat, avaClient)
                    If result.succeed Then
                        line.Result += "Document adjusted. "
                    Else
                        line.Result += "Error adjusting document: " & result.error & ". "
                    End If
                Else
                    result = TaxBiz.ReconcileDocument(line.SapDocEntry, line.SapDocType, line.DocumentCode, line.CancelInvoice, AvataxSettings.AddTaxToUdfReconcile, commit, usepaydat, avaClient)

                    If result.succeed Then
                        ' On success, the grid shows whatever text ReconcileDocument returned.
                        line.Result += result.returnObject.ToString

                    Else
                        line.Result += "Post failed: " & result.error
                    End If
                End If

                ' Messages longer than the 254-character column are cut to their first 250
                ' characters. Example: a 300-character error keeps 250.
                If line.Result.Length > 254 Then
                    line.Result = line.Result.Substring(0, 250)
                End If

                'UPDATED THE GRID'S STATUS/RESULT
                oForm.Freeze(True)
                ' Index is the grid row recorded in the first pass, so each result lands on the
                ' row it came from even though only selected rows were collected.
                odtdata.SetValue("Post Result", line.Index, line.Result)
                oForm.Freeze(False)

            Next

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            If Not (lblStatus Is Nothing) Then
                lblStatus.Caption = ""
            End If

            ThreadStopButtons()
        End Try
    End Sub

    'METHOD TO COMMIT TRANSACTIONS
    Private Sub CommitThread()
        ' Commits the selected rows in Avatax. It uses the same first pass as PostThread but
        ' collects every selected row, with no existence check and no down-payment setting check,
        ' then passes each one to CommitTransaction and writes the outcome.
        Dim oForm As SAPbouiCOM.Form
        Dim odtdata, odt As SAPbouiCOM.DataTable
        Dim i As Integer
        Dim docType As SAPbobsCOM.BoObjectTypes
        Dim cancel As Boolean
        Dim result As Valrabex.Common.FunctionResult
        Dim forceRepost As Boolean


        Dim docsToPost = New List(Of ReconcileLineModel)

        Dim lblStatus As SAPbouiCOM.StaticText = Nothing


        Try
            ' Like PostThread, this reads its tables from the active form, so the form has to be
            ' active when the thread starts.
            oForm = HandleSAPB1.SBO_Application.Forms.ActiveForm

            lblStatus = oForm.Items.Item("lblstatus").Specific

            odtdata = oForm.DataSources.DataTables.Item("dtdata")
            odt = oForm.DataSources.DataTables.Item("dt")

            odt.SetValue("working", 0, 1)
            forceRepost = odt.GetValue("chkRePost", 0) = "Y"

            LockButtons()

            lblStatus.Caption = "Loading grid data"

            For i = 0 To odtdata.Rows.Count - 1

                If odt.GetValue("working", 0) = 0 Then
                    ThreadStopButtons()
                    Exit Sub
                End If

                If odtdata.GetValue("Sel", i) = "Y" Then

                    Dim line As New ReconcileLineModel
                    line.Index = i
                    line.SapDocTypeStr = odtdata.GetValue("SAP DocType", i).ToString.ToLower
                    line.TransactionCode = odtdata.GetValue("SAP DocNum", i).ToString
                    docType = Nothing : cancel = False
                    Select Case line.SapDocTypeStr
                        Case "salesinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oInvoices
                            cancel = False
                        Case "cancelinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oInvoices
                            cancel = True
                            line.TransactionCode = "C" + line.TransactionCode
                        Case "returninvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oCreditNotes
                            cancel = False
                        Case "cancelreturninvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oCreditNotes
                            cancel = True
                        Case "downpaymentinvoice"
                            docType = SAPbobsCOM.BoObjectTypes.oDownPayments
                            cancel = False
                            line.TransactionCode = "DP" + line.TransactionCode
                    End Select

                    line.SapDocEntry = odtdata.GetValue("SAP DocEntry", i)
                    line.DocumentCode = odtdata.GetValue("SAP DocNum", i)

                    line.ExistsInAvatax = odtdata.GetValue("Exists in Avatax", i) = "Yes"
                    line.CancelInvoice = cancel

                    line.SapDocType = docType

                    docsToPost.Add(line)

                End If

            Next

            ' If the client cannot be created, nothing is committed and no results are written.
            result = AvataxCommon.AvataxClientGet()

            If result.succeed = False Then
                Exit Sub
            End If

            Dim avaClient = DirectCast(result.returnObject, Avalara.AvaTax.RestClient.AvaTaxClient)

            Dim Totaldocs = docsToPost.Count
            Dim processedDocs = 1

            ' The stop flag is checked before each document, so Stop leaves the remaining
            ' documents uncommitted with blank results.
            For Each line In docsToPost

                If odt.GetValue("working", 0) = 0 Then
                    ThreadStopButtons()
                    Exit Sub
                End If

                lblStatus.Caption = "Processing document " & processedDocs & " of " & Totaldocs
                processedDocs += 1

                ' The commit is attempted whatever the "Exists in Avatax" value is.
                result = TaxBiz.CommitTransaction(line.SapDocEntry, line.SapDocType, line.DocumentCode, line.CancelInvoice, avaClient)

                If result.succeed Then
                    line.Result += "Document committed. "
                Else
                    line.Result += "Error on document commit: " & result.error & ". "
                    ' Only failure text is cut to 250 characters. The success message is fixed and
                    ' short.
                    If line.Result.Length > 254 Then
                        line.Result = line.Result.Substring(0, 250)
                    End If
                End If

                'UPDATED THE GRID'S STATUS/RESULT
                oForm.Freeze(True)
                ' Results are written back by the stored grid index, one row at a time, under a
                ' short freeze.
                odtdata.SetValue("Post Result", line.Index, line.Result)
                oForm.Freeze(False)

            Next


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            If Not (lblStatus Is Nothing) Then
                lblStatus.Caption = ""
            End If

            ThreadStopButtons()
        End Try
    End Sub

End Class
