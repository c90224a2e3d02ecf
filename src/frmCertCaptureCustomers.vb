' Drives a SAP Business One form that compares business partners with customers in the CertCapture
' service, then pushes local customers there or deletes remote ones. MenuEvent opens or builds the
' form, and Main_Events sends item presses and choose-from-list picks to handlers that read their
' filters from row 0 of the "dt" data table. On pane level 1, LoadFromSAP lists local customers
' and flags those that already exist remotely, and UpsertInCertCapture sends the checked rows on a
' background worker. On pane level 2, LoadFromCertCapture pages through remote customers, and
' DeleteAtCertCapture removes the checked ones. SetControlsStatus toggles the buttons together
' with the shared running flag that lets btnStop end an upsert between rows. Option Compare Text
' makes the string comparisons done with =, <> and Select Case here case-insensitive.
Option Compare Text

Imports Valrabex.AvataxLogic.CertCapture
Imports Valrabex.AvataxLogic
Imports Valrabex.Common.Logging
Imports Newtonsoft.Json.Linq

Public Class frmCertCaptureCustomers
    ''' <summary>
    ''' Unique ID of the loaded form. Every handler finds the open form through it, and MenuEvent
    ''' shows an already open form with this ID instead of loading a second one.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_CC_CUST"
    ''' <summary>
    ''' Country and state lists are filled by CustomerGetJson after their first successful fetch.
    ''' Because they are shared fields, they outlive the form and are reused by every later upsert;
    ''' while a list is Nothing, the next call fetches it again.
    ''' </summary>
    Private Shared certCaptureCountries As JArray = Nothing
    Private Shared certCaptureStates As JArray = Nothing
    ''' <summary>
    ''' Set to True whenever SetControlsStatus disables the controls and to False when it enables
    ''' them. btnStop also clears it, and the upsert loop reads it before each row, so a stop takes
    ''' effect between rows, not in the middle of one.
    ''' </summary>
    Private Shared running As Boolean = False

    ''' <summary>
    ''' Acts only on the after-action menu event. Forms.Item throws when no form with formId is
    ''' open, and that exception is what sends control into the load-and-initialise path below.
    ''' </summary>
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = False Then
            Try
                oForm = SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    ' Builds the form from its XML resource. If the form still cannot be found
                    ' afterwards, the menu event ends silently without an error.
                    LoadXmlObject("VALRABEX_AvataxCertCaptCustomers")

                    Try
                        oForm = SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' The filter controls are bound to a single row of "dt", so one row must exist
                    ' before any value is set. This seeds the defaults that later code reads:
                    ' expzon Y, expzonbt N, 100 rows per page, page 1 and remark match type E.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add(1)
                    oForm.DataSources.DataTables.Item("dt").SetValue("expzon", 0, "Y")
                    oForm.DataSources.DataTables.Item("dt").SetValue("expzonbt", 0, "N")
                    oForm.DataSources.DataTables.Item("dt").SetValue("perPage", 0, "100")
                    oForm.DataSources.DataTables.Item("dt").SetValue("page", 0, "1")
                    oForm.DataSources.DataTables.Item("dt").SetValue("filterRemTyp", 0, "E")

                    ' Fills the group, tax-status and active-status combos. The values the user
                    ' picks land in "dt" as bpgroup, taxliable and active, which LoadFromSAP turns
                    ' into SQL filters.
                    ComboData.LoadBPGroups(oForm.Items.Item("cmbbpgrp").Specific, "C")
                    ComboData.LoadVatStatus(oForm.Items.Item("cmbtax").Specific, True)
                    ComboData.LoadCustomerActiveStatus(oForm.Items.Item("cmbactive").Specific, True)

                    ' Each of the twelve property combos gets the same list. LoadFromSAP later
                    ' maps the filter values bpprop1 to bpprop12 onto the columns QryGroup1 to
                    ' QryGroup12.
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp01").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp02").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp03").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp04").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp05").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp06").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp07").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp08").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp09").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp10").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp11").Specific)
                    ComboData.LoadBPProperty(oForm.Items.Item("cmbbpp12").Specific)

                    ' The captions are looked up with the keys "1" to "12". A missing key throws,
                    ' the outer Catch logs it, and the form is left hidden because the Visible
                    ' assignment below is never reached.
                    Dim bpPropsNames As Dictionary(Of String, String) = Valrabex.AvataxLogic.Data.BPPropertiesNamesGet()

                    CType(oForm.Items.Item("lblbpp01").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("1")
                    CType(oForm.Items.Item("lblbpp02").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("2")
                    CType(oForm.Items.Item("lblbpp03").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("3")
                    CType(oForm.Items.Item("lblbpp04").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("4")
                    CType(oForm.Items.Item("lblbpp05").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("5")
                    CType(oForm.Items.Item("lblbpp06").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("6")
                    CType(oForm.Items.Item("lblbpp07").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("7")
                    CType(oForm.Items.Item("lblbpp08").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("8")
                    CType(oForm.Items.Item("lblbpp09").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("9")
                    CType(oForm.Items.Item("lblbpp10").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("10")
                    CType(oForm.Items.Item("lblbpp11").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("11")
                    CType(oForm.Items.Item("lblbpp12").Specific, SAPbouiCOM.StaticText).Caption = bpPropsNames("12")

                    ' Selects the foSAP folder, so the form opens with that pane active.
                    oForm.Items.Item("foSAP").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                    ' Both grids get their data table columns here, before any load runs. The
                    ' load, check and upsert code writes to columns by name, so these columns must
                    ' already exist.
                    FormatGridSap()
                    FormatGridCertCapture()

                    oForm.Visible = True

                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only item-pressed and choose-from-list events are handled. Any exception from a handler is
    ''' logged here, and BubbleEvent is never changed.
    ''' </summary>
    Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the chosen business partner code into the bpfrom or bpto filter. LoadFromSAP then
    ''' uses these values as the lower and upper bounds of the code range.
    ''' </summary>
    Private Shared Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oDT As SAPbouiCOM.DataTable
        Dim form As SAPbouiCOM.Form

        Try
            If pVal.BeforeAction = False Then
                form = SBO_Application.Forms.Item(FormUID)

                Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                ' The same event object also implements the choose-from-list interface, so this
                ' cast exposes the list ID and the selected rows.
                oCFLEvento = pVal
                Dim cflId As String

                form.ChooseFromLists.Item(oCFLEvento.ChooseFromListUID)

                oDT = oCFLEvento.SelectedObjects
                ' SelectedObjects is Nothing when the list closes without a choice, and in that
                ' case the filter keeps its old value.
                If (oDT Is Nothing) Then
                    Exit Sub
                End If

                cflId = oCFLEvento.ChooseFromListUID

                Select Case cflId
                    Case Is = "cflbpfrom"
                        ' Only the CardCode of the first selected row is used, even if several
                        ' rows were picked.
                        form.DataSources.DataTables.Item("dt").SetValue("bpfrom", 0, oDT.GetValue("CardCode", 0))
                    Case Is = "cflbpto"
                        form.DataSources.DataTables.Item("dt").SetValue("bpto", 0, oDT.GetValue("CardCode", 0))
                End Select
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Every button except btnStop acts only on the after-action event. Each handler reads the
    ''' current filter row and writes its results back into the grids' data tables.
    ''' </summary>
    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim form As SAPbouiCOM.Form
        Dim dt As SAPbouiCOM.DataTable
        Dim pageNum As Integer

        Try
            form = SBO_Application.Forms.Item(FormUID)

            Select Case pVal.ItemUID
                Case "btnLoad"
                    If pVal.BeforeAction = False Then
                        ' The Load button is shared by both panes, and the active pane level
                        ' decides which source is loaded. Any other pane level does nothing.
                        Select Case form.PaneLevel
                            Case "1"
                                LoadFromSAP()
                            Case "2"
                                LoadFromCertCapture()
                        End Select
                    End If

                Case "btnPrev"
                    If pVal.BeforeAction = False Then
                        dt = form.DataSources.DataTables.Item("dt")
                        ' Steps the page back but never below 1. For example, "3" becomes 2, while
                        ' "1", "0" or text that is not a number all become 1. The new page is
                        ' stored back into "dt" before the reload, so LoadFromCertCapture reads it
                        ' from there.
                        If Integer.TryParse(dt.GetValue("page", 0), pageNum) Then
                            If pageNum > 1 Then
                                pageNum = pageNum - 1
                            Else
                                pageNum = 1
                            End If
                        Else
                            pageNum = 1
                        End If
                        dt.SetValue("page", 0, pageNum)
                        LoadFromCertCapture()
                    End If

                Case "btnNext"
                    If pVal.BeforeAction = False Then
                        dt = form.DataSources.DataTables.Item("dt")
                        ' Steps the page forward. For example, "2" becomes 3, while "0", a
                        ' negative value or text that is not a number becomes 1. No upper bound is
                        ' checked here, so a page past the end yields the "No records found"
                        ' message.
                        If Integer.TryParse(dt.GetValue("page", 0), pageNum) Then
                            If pageNum >= 1 Then
                                pageNum = pageNum + 1
                            Else
                                pageNum = 1
                            End If
                        Else
                            pageNum = 1
                        End If
                        dt.SetValue("page", 0, pageNum)
                        LoadFromCertCapture()
                    End If

                Case "btnStop"
                    ' This runs on both the before and the after event. It only clears the flag,
                    ' and UpsertInCertCapture notices the change at the start of its next row.
                    running = False

                Case "btnUpsert"
                    If pVal.BeforeAction = False Then
                        ' The upsert runs on a BackgroundWorker so the UI can still receive the
                        ' btnStop press. A new worker and new handlers are created on each press;
                        ' the controls are disabled first, so a second press cannot start another.
                        SetControlsStatus(False)
                        Dim bw As System.ComponentModel.BackgroundWorker = New System.ComponentModel.BackgroundWorker
                        AddHandler bw.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf Bw_DoWork)
                        AddHandler bw.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf Bw_RunWorkerCompleted)
                        ' Returns at once, so this press handler finishes while Bw_DoWork runs.
                        ' Bw_RunWorkerCompleted then enables the controls again.
                        bw.RunWorkerAsync()
                    End If

                Case "btnDelete"
                    If pVal.BeforeAction = False Then
                        DeleteAtCertCapture()
                    End If

                Case "btnChkAll"
                    If pVal.BeforeAction = False Then
                        Check(True)
                    End If

                Case "btnUchkAll"
                    If pVal.BeforeAction = False Then
                        Check(False)
                    End If

            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are caught and logged here, so the completed handler always runs without a
    ''' pending error.
    ''' </summary>
    Private Shared Sub Bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Disabling the controls also sets running to True, which the upsert loop requires in
            ' order to process any row.
            SetControlsStatus(False)
            UpsertInCertCapture()
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the controls and clears running once the worker ends, whether it finished, stopped
    ''' or failed.
    ''' </summary>
    Private Shared Sub Bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SetControlsStatus(True)
    End Sub

    ''' <summary>
    ''' Sets the Sel checkbox of every row in the grid of the active pane to Y or N. Pane level 1
    ''' targets the local customer grid, and any other level targets the remote one.
    ''' </summary>
    Private Shared Sub Check(ByVal value As Boolean)
        Dim dt As SAPbouiCOM.DataTable
        Dim form As SAPbouiCOM.Form = Nothing
        Dim chk As String

        Try
            form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)
            If form.PaneLevel = "1" Then
                dt = form.DataSources.DataTables.Item("dtgridsap")
            Else
                dt = form.DataSources.DataTables.Item("dtgridcc")
            End If

            ' If the grids were never formatted, the "Sel" column is missing and the method exits
            ' quietly. The Finally block still unfreezes the form.
            Try
                dt.Columns.Item("Sel")
            Catch ex As Exception
                Exit Sub
            End Try

            chk = If(value = True, "Y", "N")

            For i As Integer = 0 To dt.Rows.Count - 1
                dt.SetValue("Sel", i, chk)
            Next

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            form.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the action buttons and item "2" together, and enables btnStop only while the others
    ''' are disabled. Freezing the form around the changes redraws it once; on an exception the form
    ''' stays frozen, because the unfreeze sits inside the Try.
    ''' </summary>
    Private Shared Sub SetControlsStatus(ByVal status As Boolean)
        Try
            Dim form As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)
            form.Items.Item("btnUpsert").Enabled = status
            form.Items.Item("btnDelete").Enabled = status
            form.Items.Item("btnLoad").Enabled = status
            form.Items.Item("2").Enabled = status
            form.Items.Item("btnStop").Enabled = Not status
            ' Ties the running flag to the disabled state. Every load, upsert and delete that
            ' disables the controls therefore also marks the form as running.
            running = Not status
            form.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the remote grid with one page of remote customers. It adds an ExistsInSAP flag for
    ''' each one by counting local business partners with the same customer number.
    ''' </summary>
    Private Shared Sub LoadFromCertCapture()
        Dim result As Valrabex.Common.FunctionResult
        Dim form As SAPbouiCOM.Form = Nothing
        Dim conddt, ccdt As SAPbouiCOM.DataTable
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim rowIndex, perPage, page As Integer
        Dim data As JArray

        Try
            SetControlsStatus(False)
            form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)
            conddt = form.DataSources.DataTables.Item("dt")
            ccdt = form.DataSources.DataTables.Item("dtgridcc")
            rs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Normalises the paging values. For example, page "0" or "x" becomes 1, and perPage
            ' "-5" becomes 1, while the default "100" is kept.
            If Integer.TryParse(conddt.GetValue("page", 0), page) Then
                If page <= 0 Then page = 1
            Else
                page = 1
            End If

            If Integer.TryParse(conddt.GetValue("perPage", 0), perPage) Then
                If perPage <= 0 Then perPage = 1
            Else
                perPage = 1
            End If

            ' The grid is emptied before the fetch, so an error or an empty page leaves it blank
            ' rather than showing the previous page.
            ccdt.Rows.Clear()
            ' .Result blocks the UI thread until the remote call finishes. An early Exit Sub still
            ' runs the Finally block, which unfreezes the form and enables the controls.
            result = CertCaptureClient.CustomersFind(perPage, page).Result
            If result.succeed = False Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & result.[error], "error", "", False, False)
                Exit Sub
            End If

            data = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
            If data.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Exit Sub
            End If
            ' rowIndex tracks the row that Rows.Add has just appended, because SetValue addresses
            ' rows by index.
            rowIndex = 0

            For Each customer As JObject In data

                ccdt.Rows.Add(1)
                ccdt.SetValue("Id", rowIndex, customer("id").ToString)
                ccdt.SetValue("ClientId", rowIndex, customer("client_id").ToString)
                ccdt.SetValue("Customer Number", rowIndex, customer("customer_number").ToString)
                ccdt.SetValue("Name", rowIndex, customer("name").ToString)
                ccdt.SetValue("Created", rowIndex, customer("created").ToString)
                ccdt.SetValue("Modified", rowIndex, customer("modified").ToString)
                ccdt.SetValue("Address Line1", rowIndex, customer("address_line1").ToString)
                ccdt.SetValue("Address Line2", rowIndex, customer("address_line2").ToString)
                ccdt.SetValue("City", rowIndex, customer("city").ToString)
                ccdt.SetValue("Zip", rowIndex, customer("zip").ToString)
                ' State and country are nested objects. They are read only when the key exists and
                ' its text is not blank, so a null or empty value leaves the cell empty.
                If customer.ContainsKey("state") AndAlso customer("state").ToString.Trim <> "" Then
                    ccdt.SetValue("State", rowIndex, customer("state")("name").ToString)
                End If
                If customer.ContainsKey("country") AndAlso customer("country").ToString.Trim <> "" Then
                    ccdt.SetValue("Country", rowIndex, customer("country")("abbreviation").ToString)
                End If
                ccdt.SetValue("Email", rowIndex, customer("email_address").ToString)
                ccdt.SetValue("Contact", rowIndex, customer("contact_name").ToString)

                ' Single quotes in the customer number are doubled before it goes into the count
                ' query; for example, O'Neil becomes O''Neil. One query runs per listed customer.
                rs.DoQuery(String.Format(DbRes.GetString("BPCount"), customer("customer_number").ToString.Replace("'", "''")))
                If Convert.ToInt32(rs.Fields.Item(0).Value) > 0 Then
                    ccdt.SetValue("ExistsInSAP", rowIndex, "Yes")
                Else
                    ccdt.SetValue("ExistsInSAP", rowIndex, "No")
                End If

                rowIndex = rowIndex + 1

            Next

            AvataxCommonBiz.SetStatusBarMessage("CertCapture customers loaded", "success", "", False, False)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' The recordset is released before the form is unfrozen and the controls are enabled,
            ' and this runs on every exit path.
            Util_ReleaseObject(rs)
            form.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the remote grid's columns. The grid shows the data table's columns in the order
    ''' they are added, with Sel first.
    ''' </summary>
    Private Shared Sub FormatGridCertCapture()
        Dim form As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
        Dim dt As SAPbouiCOM.DataTable
        Dim grid As SAPbouiCOM.Grid

        Try
            form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)
            grid = TryCast(form.Items.Item("gridcc").Specific, SAPbouiCOM.Grid)
            dt = form.DataSources.DataTables.Item("dtgridcc")

            ' Clear removes both the rows and the columns, so calling this again does not add the
            ' columns twice.
            dt.Clear()

            dt.Columns.Add("Sel", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 1)
            dt.Columns.Add("Result", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_Integer, 254)
            dt.Columns.Add("ExistsInSAP", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            dt.Columns.Add("ClientId", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Customer Number", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Created", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Modified", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Address Line1", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Address Line2", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("City", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Zip", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("State", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Country", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Contact", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

            ' Sel becomes a checkbox column holding Y or N, the values that Check writes and
            ' DeleteAtCertCapture tests.
            grid.Columns.Item("Sel").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            grid.Columns.Item("RowsHeader").Width = 30
            grid.Columns.Item("Sel").Width = 30

            ' The loop starts at column 1, so only column 0 (Sel) stays editable, and the user can
            ' tick rows but not change the data.
            For i As Integer = 1 To grid.Columns.Count - 1
                grid.Columns.Item(i).Editable = False
            Next

            grid.Columns.Item("Result").TitleObject.Sortable = True
            grid.Columns.Item("Id").TitleObject.Sortable = True
            grid.Columns.Item("ExistsInSAP").TitleObject.Sortable = True
            grid.Columns.Item("ClientId").TitleObject.Sortable = True
            grid.Columns.Item("Customer Number").TitleObject.Sortable = True
            grid.Columns.Item("Name").TitleObject.Sortable = True
            grid.Columns.Item("Created").TitleObject.Sortable = True
            grid.Columns.Item("Modified").TitleObject.Sortable = True
            grid.Columns.Item("Address Line1").TitleObject.Sortable = True
            grid.Columns.Item("Address Line2").TitleObject.Sortable = True
            grid.Columns.Item("City").TitleObject.Sortable = True
            grid.Columns.Item("Zip").TitleObject.Sortable = True
            grid.Columns.Item("State").TitleObject.Sortable = True
            grid.Columns.Item("Country").TitleObject.Sortable = True
            grid.Columns.Item("Email").TitleObject.Sortable = True
            grid.Columns.Item("Contact").TitleObject.Sortable = True

            ' Makes Customer Number a linked column for object type "2", so each value shows a
            ' link button.
            TryCast(grid.Columns.Item("Customer Number"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            form.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' Lists local customers matching the filters and flags which ones exist in CertCapture. The
    ''' remote customers are fetched 1000 a page until a page is not full.
    ''' </summary>
    Private Shared Sub LoadFromSAP()
        ' Besides the remote list, this reads local customers with a query built from the filter
        ' row. A row is added only when it passes the existscc filter.
        Dim result As Valrabex.Common.FunctionResult
        Dim form As SAPbouiCOM.Form = Nothing
        Dim conddt, sapdt As SAPbouiCOM.DataTable
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim sql As String = ""
        Dim rowIndex As Integer
        Dim existsInCertCapture As Boolean

        Try
            SetControlsStatus(False)
            form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)
            conddt = form.DataSources.DataTables.Item("dt")
            sapdt = form.DataSources.DataTables.Item("dtgridsap")
            rs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sapdt.Rows.Clear()

            ' Fetches the first remote page at the fixed size of 1000.
            result = CertCaptureClient.CustomersFind(1000, 1).Result
            If result.succeed = False Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & result.[error], "error", "", False, False)
                Exit Sub
            End If
            Dim data As JArray = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
            ' A full page may be followed by more: read the next pages until one is not full.
            Dim page As Integer = 1
            Dim pageData As JArray = data
            ' Worked example: 2,350 remote customers come back in pages of 1000, 1000 and 350, and
            ' the page of 350 ends the loop after three calls. With exactly 2,000, a third call
            ' returns an empty page and stops.
            While pageData.Count = 1000
                page += 1
                result = CertCaptureClient.CustomersFind(1000, page).Result
                If result.succeed = False Then
                    AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & result.[error], "error", "", False, False)
                    Exit Sub
                End If
                pageData = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
                ' Merge appends the items of each further page to the first array, so data ends up
                ' holding every remote customer.
                data.Merge(pageData)
            End While

            ' Each filter below is appended to the base query text with a leading space, so the
            ' base query must be able to accept further conditions after it.
            sql = String.Format(DbRes.GetString("BpCertCaptureFind"))

            ' Free-text filters have their single quotes doubled before they go into the SQL. The
            ' code range uses bpfrom as the lower bound and bpto as the upper bound.
            If conddt.GetValue("bpfrom", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("BpCertCaptureFilter1"), conddt.GetValue("bpfrom", 0).ToString().Replace("'", "''").Trim)
            End If

            If conddt.GetValue("bpto", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("BpCertCaptureFilter2"), conddt.GetValue("bpto", 0).ToString().Replace("'", "''").Trim)
            End If

            If conddt.GetValue("bpgroup", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "GroupCode", conddt.GetValue("bpgroup", 0).ToString.Trim)
            End If

            If conddt.GetValue("taxliable", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "VatStatus", conddt.GetValue("taxliable", 0).ToString.Trim)
            End If

            ' Active Y keeps customers with frozenFor N, and active N keeps those with frozenFor
            ' Y. Any other value, including blank, adds no filter.
            Select Case conddt.GetValue("active", 0).ToString.Trim
                Case "Y"
                    sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "frozenFor", "N")
                Case "N"
                    sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "frozenFor", "Y")
            End Select

            ' Each non-blank property filter adds an equality test on the matching QryGroup
            ' column, and all the filters combine with one another.
            If conddt.GetValue("bpprop1", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup1", conddt.GetValue("bpprop1", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop2", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup2", conddt.GetValue("bpprop2", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop3", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup3", conddt.GetValue("bpprop3", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop4", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup4", conddt.GetValue("bpprop4", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop5", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup5", conddt.GetValue("bpprop5", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop6", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup6", conddt.GetValue("bpprop6", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop7", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup7", conddt.GetValue("bpprop7", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop8", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup8", conddt.GetValue("bpprop8", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop9", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup9", conddt.GetValue("bpprop9", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop10", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup10", conddt.GetValue("bpprop10", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop11", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup11", conddt.GetValue("bpprop11", 0).ToString.Trim)
            End If
            If conddt.GetValue("bpprop12", 0).ToString.Trim <> "" Then
                sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup12", conddt.GetValue("bpprop12", 0).ToString.Trim)
            End If

            ' The remarks filter applies only when filterRem is Y. The match type picks equal (E),
            ' not equal (N) or like (L) against Notes; any other type adds nothing.
            If conddt.GetValue("filterRem", 0).ToString.ToUpper.Trim = "Y" Then
                Select Case conddt.GetValue("filterRemTyp", 0).ToString.ToUpper.Trim
                    Case "E"
                        sql = sql & " " & String.Format(DbRes.GetString("FilterStrEqual"), "OCRD", "Notes", conddt.GetValue("filterRemVal", 0).ToString().Replace("'", "''"))
                    Case "N"
                        sql = sql & " " & String.Format(DbRes.GetString("FilterStrNotEqual"), "OCRD", "Notes", conddt.GetValue("filterRemVal", 0).ToString().Replace("'", "''"))
                    Case "L"
                        sql = sql & " " & String.Format(DbRes.GetString("FilterStrLike"), "OCRD", "Notes", conddt.GetValue("filterRemVal", 0).ToString().Replace("'", "''"))
                End Select
            End If

            ' MoveFirst positions the recordset on its first row before the loop reads it. When
            ' the query returns nothing, EoF is already True and the grid stays empty.
            rs.DoQuery(sql)
            rs.MoveFirst()
            rowIndex = 0

            While Not rs.EoF

                ' A customer counts as existing remotely when any remote record's customer_number
                ' equals the trimmed CardCode.
                existsInCertCapture = If(data.Where(Function(x) x("customer_number") = rs.Fields.Item("CardCode").Value.ToString.Trim).Count > 0, True, False)

                ' When existscc is Y, local customers with no remote match are skipped. The
                ' recordset still advances but rowIndex does not, so the rows in the grid stay
                ' contiguous.
                If conddt.GetValue("existscc", 0).ToString.Trim = "Y" And existsInCertCapture = False Then
                    rs.MoveNext()
                    Continue While
                End If

                sapdt.Rows.Add(1)

                If existsInCertCapture Then
                    sapdt.SetValue("ExistsInCertCapture", rowIndex, "Yes")
                Else
                    sapdt.SetValue("ExistsInCertCapture", rowIndex, "No")
                End If

                sapdt.SetValue("Code", rowIndex, rs.Fields.Item("CardCode").Value.ToString.Trim)
                sapdt.SetValue("Name", rowIndex, rs.Fields.Item("CardName").Value.ToString.Trim)
                sapdt.SetValue("Contact Person", rowIndex, rs.Fields.Item("CntctPrsn").Value.ToString.Trim)
                sapdt.SetValue("Email", rowIndex, rs.Fields.Item("E_Mail").Value.ToString.Trim)
                sapdt.SetValue("Fax", rowIndex, rs.Fields.Item("Fax").Value.ToString.Trim)
                sapdt.SetValue("Street", rowIndex, rs.Fields.Item("Street").Value.ToString.Trim)
                sapdt.SetValue("City", rowIndex, rs.Fields.Item("City").Value.ToString.Trim)
                sapdt.SetValue("State", rowIndex, rs.Fields.Item("State").Value.ToString.Trim)
                sapdt.SetValue("Zip", rowIndex, rs.Fields.Item("ZipCode").Value.ToString.Trim)
                sapdt.SetValue("Country", rowIndex, rs.Fields.Item("Country").Value.ToString.Trim)

                rs.MoveNext()
                rowIndex = rowIndex + 1
            End While

            AvataxCommonBiz.SetStatusBarMessage("SAP customers loaded", "success", "", False, False)

        Catch ex As Exception
            ' The built SQL is logged before the exception, so a failing query can be inspected.
            Logger.Log.Info(sql)
            Logger.Ex(ex, "", True)
        Finally
            Util_ReleaseObject(rs)
            form.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the local grid's columns. Sel comes first, and its Y or N values are what
    ''' UpsertInCertCapture tests.
    ''' </summary>
    Private Shared Sub FormatGridSap()
        Dim form As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
        Dim dt As SAPbouiCOM.DataTable
        Dim grid As SAPbouiCOM.Grid

        Try
            form.Freeze(True)
            grid = TryCast(form.Items.Item("gridsap").Specific, SAPbouiCOM.Grid)
            dt = form.DataSources.DataTables.Item("dtgridsap")

            ' Clearing removes any earlier columns, so the Add calls below do not duplicate them.
            dt.Clear()

            dt.Columns.Add("Sel", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 1)
            dt.Columns.Add("Result", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("ExistsInCertCapture", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            dt.Columns.Add("Data match", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            dt.Columns.Add("Contact Person", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Phone", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Fax", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Street", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("City", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("State", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Zip", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Country", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

            ' Sel becomes a checkbox column, and Check and the upsert both use its Y or N values.
            grid.Columns.Item("Sel").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            grid.Columns.Item("RowsHeader").Width = 30
            grid.Columns.Item("Sel").Width = 30

            grid.Columns.Item("Code").TitleObject.Sortable = True
            grid.Columns.Item("Result").TitleObject.Sortable = True
            grid.Columns.Item("Name").TitleObject.Sortable = True
            grid.Columns.Item("Sel").TitleObject.Sortable = True
            grid.Columns.Item("ExistsInCertCapture").TitleObject.Sortable = True
            grid.Columns.Item("Data match").TitleObject.Sortable = True
            grid.Columns.Item("Contact Person").TitleObject.Sortable = True
            grid.Columns.Item("Email").TitleObject.Sortable = True
            grid.Columns.Item("Phone").TitleObject.Sortable = True
            grid.Columns.Item("Fax").TitleObject.Sortable = True
            grid.Columns.Item("Street").TitleObject.Sortable = True
            grid.Columns.Item("City").TitleObject.Sortable = True
            grid.Columns.Item("State").TitleObject.Sortable = True
            grid.Columns.Item("Zip").TitleObject.Sortable = True
            grid.Columns.Item("Country").TitleObject.Sortable = True

            ' The loop starts at index 1, so only the first column, Sel, stays editable.
            For i As Integer = 1 To grid.Columns.Count - 1
                grid.Columns.Item(i).Editable = False
            Next

            ' Makes Code a linked column for object type "2", so each value shows a link button.
            TryCast(grid.Columns.Item("Code"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            form.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. For each checked row of the local grid, it builds the customer
    ''' from local data, adds it remotely, and optionally adds ship-to states. Each step writes its
    ''' outcome into that row's Result cell, and a later step overwrites an earlier one.
    ''' </summary>
    Private Shared Sub UpsertInCertCapture()
        Dim result As Valrabex.Common.FunctionResult
        Dim form As SAPbouiCOM.Form = Nothing

        Try
            form = SBO_Application.Forms.Item(formId)
            Dim cdt As SAPbouiCOM.DataTable = form.DataSources.DataTables.Item("dt")
            Dim dt As SAPbouiCOM.DataTable = form.DataSources.DataTables.Item("dtgridsap")
            ' Reads both options as Y or N, ignoring case and spaces. The state step runs when
            ' either option is Y.
            Dim expStates As Boolean = If(cdt.GetValue("expzon", 0).ToString.Trim.ToUpper = "Y", True, False)
            Dim expStatesBt As Boolean = If(cdt.GetValue("expzonbt", 0).ToString.Trim.ToUpper = "Y", True, False)

            ' The rows are read from the data table's XML rather than through GetValue. The i-th
            ' Row node matches the i-th data table row, so the Result writes below land on the
            ' same row.
            Dim gridXml As String = dt.GetAsXML()
            Dim gridDoc As New Xml.XmlDocument
            gridDoc.LoadXml(gridXml)

            Dim rowsDoc As New Xml.XmlDocument
            Dim rowNodes As Xml.XmlNodeList = rowsDoc.ImportNode(gridDoc.SelectSingleNode("//*[local-name()='Rows']"), True).SelectNodes(".//*[local-name()='Row']")

            For i As Integer = 0 To rowNodes.Count - 1
                Dim node As Xml.XmlNode = rowNodes(i)

                ' Checked before each row, so pressing btnStop lets the current row finish and
                ' then ends the loop. Rows not yet reached get no Result.
                If running = False Then Exit For

                If GetDtGridCellData(node, "Sel").ToUpper = "Y" Then

                    ' A failure to build the customer JSON is written to Result and skips the
                    ' remote calls for that row.
                    result = CustomerGetJson(GetDtGridCellData(node, "Code"))

                    If result.succeed = False Then
                        dt.SetValue("Result", i, result.[error])
                        Continue For
                    End If

                    Dim customerJson As JObject = TryCast(result.returnObject, JObject)

                    ' Blocks the worker until the add returns. Its outcome is written to Result
                    ' before the optional state step.
                    result = CertCaptureClient.CustomerAdd(customerJson).Result

                    ' The form is frozen while this row's Result cell is updated, and unfrozen
                    ' before the next row, including on the Continue For path below.
                    form.Freeze(True)

                    If result.succeed = False Then
                        dt.SetValue("Result", i, "Error:  " & result.error)
                    Else
                        Dim cusJObj As String = result.returnObject
                        dt.SetValue("Result", i, "Customer saved to CertCapture")
                    End If
                    If expStates Or expStatesBt Then

                        ' Reads the states for this customer number using the two option flags. A
                        ' failure here replaces the add outcome in Result and skips the ship-to
                        ' call.
                        result = CertCaptureData.BpStatesGet(customerJson("customer_number"), expStates, expStatesBt)
                        If result.succeed = False Then
                            dt.SetValue("Result", i, result.error)
                            form.Freeze(False)
                            Continue For
                        End If

                        Dim statesJArr As JArray = TryCast(result.returnObject, JArray)
                        ' A failure to add the ship-to states overwrites the add outcome in the Result cell too.
                        result = CertCaptureClient.CustomerShipTosAdd(customerJson("customer_number"), statesJArr).Result
                        If result.succeed = False Then
                            dt.SetValue("Result", i, result.error)
                        End If

                    End If

                    form.Freeze(False)

                End If
            Next

            AvataxCommonBiz.SetStatusBarMessage("Operation completed", "success", "", False, False)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            form.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the Cell whose ColumnUid text equals colId and returns its Value, trimmed. For
    ''' example, a Row holding ColumnUid "Code" with Value " C001 " gives "C001". A column ID with
    ''' no matching cell throws, because SelectSingleNode returns Nothing.
    ''' </summary>
    Public Shared Function GetDtGridCellData(ByVal node As Xml.XmlNode, ByVal colId As String) As String
        Return node.SelectSingleNode("Cell/ColumnUid[text()='" & colId & "']").ParentNode.SelectSingleNode("Value").InnerText.Trim
    End Function

    ''' <summary>
    ''' Builds the JSON for one customer from the first row of the local query. Country and state
    ''' are resolved by matching their "initials" against the cached lists. It returns a
    ''' FunctionResult rather than throwing.
    ''' </summary>
    Private Shared Function CustomerGetJson(ByVal cardCode As String) As Valrabex.Common.FunctionResult
        Dim result As New Valrabex.Common.FunctionResult
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim sql As String

        Try
            ' Loads each list only while its cache is Nothing. On failure the cache stays Nothing,
            ' the status bar shows the error, and the failed result is returned, so the next
            ' customer retries the fetch.
            If certCaptureCountries Is Nothing Then
                result = CertCaptureClient.CountriesFind().Result
                If result.succeed = False Then
                    AvataxCommonBiz.SetStatusBarMessage("Error getting CertCapture list of countries: " & result.[error], "error", "", False, False)
                    Return result
                End If

                certCaptureCountries = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)

            End If

            If certCaptureStates Is Nothing Then
                result = CertCaptureClient.StatesFind().Result
                If result.succeed = False Then
                    AvataxCommonBiz.SetStatusBarMessage("Error getting CertCapture list of states: " & result.[error], "error", "", False, False)
                    Return result
                End If

                certCaptureStates = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)

            End If

            rs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Single quotes in the card code are doubled before it goes into the query, as in the
            ' other queries here.
            sql = String.Format(DbRes.GetString("BpCertCaptureGet"), cardCode.Replace("'", "''"))

            rs.DoQuery(sql)
            ' Only the first row is read. The fields named below must be present in that query's
            ' result.
            rs.MoveFirst()

            Dim result_obj As New JObject
            Dim country_obj As New JObject
            Dim country_match, state_match As JToken

            result_obj.Add("customer_number", rs.Fields.Item("CardCode").Value.ToString.Trim)
            result_obj.Add("name", rs.Fields.Item("CardName").Value.ToString.Trim)
            ' attn_name and address_line2 are always sent as empty strings.
            result_obj.Add("attn_name", "")
            result_obj.Add("contact_name", rs.Fields.Item("CntctPrsn").Value.ToString.Trim)
            result_obj.Add("address_line1", rs.Fields.Item("Street").Value.ToString.Trim)
            result_obj.Add("address_line2", "")
            result_obj.Add("phone_number", rs.Fields.Item("Phone1").Value.ToString.Trim)
            result_obj.Add("city", rs.Fields.Item("City").Value.ToString.Trim)
            result_obj.Add("zip", rs.Fields.Item("ZipCode").Value.ToString.Trim)
            result_obj.Add("email_address", rs.Fields.Item("E_Mail").Value.ToString.Trim)
            result_obj.Add("fax_number", rs.Fields.Item("Fax").Value.ToString.Trim)

            ' The local country code is compared with each remote "initials" value, and the first
            ' match supplies id and name.
            country_match = (From x In certCaptureCountries Where x("initials") = rs.Fields.Item("Country").Value.ToString.Trim).FirstOrDefault
            If Not country_match Is Nothing Then
                country_obj.Add("id", country_match("id").ToString)
                country_obj.Add("name", country_match("name").ToString)
            End If
            ' With no match the object stays empty but is still added, so the payload always
            ' carries country and state keys.
            result_obj.Add("country", country_obj)

            Dim state_obj As New JObject
            state_match = (From x In certCaptureStates Where x("initials") = rs.Fields.Item("State").Value.ToString.Trim).FirstOrDefault
            If Not state_match Is Nothing Then
                state_obj.Add("id", state_match("id").ToString)
                state_obj.Add("name", state_match("name").ToString)
            End If
            result_obj.Add("state", state_obj)

            result.SetSucceed(result_obj)
            Return result

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' Exceptions become a failed result, which the upsert writes into the row's Result
            ' cell.
            result.SetFailed(ex)
            Return result
        Finally
            ' The recordset is released on every exit path, including the early returns when a
            ' list fetch fails.
            Util_ReleaseObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Runs on the UI thread after the user confirms. It removes each checked row of the remote
    ''' grid by its Customer Number and writes the outcome into that row's Result.
    ''' </summary>
    Private Shared Sub DeleteAtCertCapture()
        Dim result As Valrabex.Common.FunctionResult
        Dim form As SAPbouiCOM.Form = Nothing

        Try
            ' MessageBox returns 1 for the first button, "Yes". Any other answer leaves before the
            ' controls are disabled.
            If SBO_Application.MessageBox("Confirm to delete selected customers at CertCapture", 4, "Yes", "No", "") <> 1 Then
                Exit Sub
            End If

            SetControlsStatus(False)
            form = SBO_Application.Forms.Item(formId)
            form.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = form.DataSources.DataTables.Item("dtgridcc")

            For i As Integer = 0 To dt.Rows.Count - 1

                ' With Option Compare Text, "y" also counts as checked.
                If dt.GetValue("Sel", i) <> "Y" Then
                    Continue For
                End If

                ' Each delete blocks until the remote call returns. A failed delete is reported in
                ' its row, and the loop moves on to the next row.
                result = CertCaptureClient.CustomerDelete(CType(dt.GetValue("Customer Number", i), String)).Result

                If result.succeed = False Then
                    dt.SetValue("Result", i, "Error: " & result.[error])
                    Continue For
                Else
                    dt.SetValue("Result", i, "Customer deleted at CertCapture")
                End If
            Next

            AvataxCommonBiz.SetStatusBarMessage("Operation completed", "success", "", False, False)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' The form variable is still Nothing if Forms.Item failed, so the unfreeze is guarded;
            ' the controls are enabled again in every case.
            If form IsNot Nothing Then form.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

End Class
