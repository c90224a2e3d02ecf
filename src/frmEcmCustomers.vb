' Shows a two-pane screen that compares business partners in the company database with customers
' held in the ECM service, uploads selected partners to ECM and deletes selected ECM customers.
' MenuEvent builds the form once and seeds the single-row filter table "dt". Main_Events routes
' button presses and choose-from-list picks to handlers that read "dt" and refill the "dtgridsap"
' or "dtgridcc" grid tables. Loads, uploads and deletes disable the controls through
' SetControlsStatus(False) before working and re-enable them in Finally; that call also sets and
' clears the shared running flag, which Stop clears to end an upload early. The upload runs on a
' BackgroundWorker and all other work on the event thread, and Option Compare Text makes the
' file's string = and Select Case comparisons case-insensitive.
Option Compare Text

Imports Avalara.AvaTax.RestClient
Imports System.Xml

''' <summary>
''' All members are Shared, so there is one set of state for this screen, and methods that are not
''' handed a FormUID find the form through formId.
''' </summary>
Public Class frmEcmCustomers


#Region "Event Handlers and Form Methods"

    ''' <summary>
    ''' UID under which the loaded form is found in the application's Forms collection; because
    ''' every lookup uses this one UID, only one copy of the screen can be open.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_ECM_CUST"
    ''' <summary>
    ''' True while a load, upload or delete is in progress, since SetControlsStatus sets it to the
    ''' opposite of the enabled state; btnStop clears it, and only UpsertInEcm reads it, once before
    ''' each row.
    ''' </summary>
    Private Shared running As Boolean = False

    ''' <summary>
    ''' Opens the screen when its menu entry is chosen, acting only on the after-action pass. A user
    ''' without the AvataxCertCapture permission gets a status-bar error and nothing opens. If the
    ''' form is already open it is only shown; otherwise Forms.Item throws and the Catch branch
    ''' creates and initialises the form.
    ''' </summary>
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        'Menu Event handlers
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            Try
                If Not Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxCertCapture") Then 'Check user authorization
                    HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Return
                End If
                'If the form has already been loaded, just show it and put it in foreground
                oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    ' Loads the form definition and then repeats the lookup that failed above; if
                    ' the form still cannot be found, the menu event ends silently without logging
                    ' anything.
                    GlobalFunctions.LoadXmlObject("VALRABEX_EcmCustomers")

                    Try
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        Return
                    End Try

                    ' "dt" holds the filter and paging values in a single row that every method
                    ' reads at row 0, so that row must exist before any SetValue. The defaults are
                    ' expzon Y, expzonbt N, 100 per page, page 1, and remark filter type E, which
                    ' LoadFromSAP turns into an equals condition.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add(1)
                    oForm.DataSources.DataTables.Item("dt").SetValue("expzon", 0, "Y")
                    oForm.DataSources.DataTables.Item("dt").SetValue("expzonbt", 0, "N")
                    oForm.DataSources.DataTables.Item("dt").SetValue("perPage", 0, "100")
                    oForm.DataSources.DataTables.Item("dt").SetValue("page", 0, "1")
                    oForm.DataSources.DataTables.Item("dt").SetValue("filterRemTyp", 0, "E")

                    ' The group, tax-status, active-status and twelve property combos are filled
                    ' before the form is shown, so the filters can be used as soon as it appears.
                    ComboData.LoadBPGroups(oForm.Items.Item("cmbbpgrp").Specific, "C")
                    ComboData.LoadVatStatus(oForm.Items.Item("cmbtax").Specific, True)
                    ComboData.LoadCustomerActiveStatus(oForm.Items.Item("cmbactive").Specific, True)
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

                    Dim propnames As Dictionary(Of String, String)
                    ' Label captions come from a dictionary keyed "1" to "12". A missing key
                    ' throws KeyNotFoundException, which the outer Catch logs, and the form then
                    ' stays loaded but is never made visible.
                    propnames = Valrabex.AvataxLogic.Data.BPPropertiesNamesGet()
                    CType(oForm.Items.Item("lblbpp01").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("1")
                    CType(oForm.Items.Item("lblbpp02").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("2")
                    CType(oForm.Items.Item("lblbpp03").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("3")
                    CType(oForm.Items.Item("lblbpp04").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("4")
                    CType(oForm.Items.Item("lblbpp05").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("5")
                    CType(oForm.Items.Item("lblbpp06").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("6")
                    CType(oForm.Items.Item("lblbpp07").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("7")
                    CType(oForm.Items.Item("lblbpp08").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("8")
                    CType(oForm.Items.Item("lblbpp09").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("9")
                    CType(oForm.Items.Item("lblbpp10").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("10")
                    CType(oForm.Items.Item("lblbpp11").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("11")
                    CType(oForm.Items.Item("lblbpp12").Specific, SAPbouiCOM.StaticText).Caption = propnames.Item("12")

                    ' Clicks the folder item so the screen opens on it, then builds both grids'
                    ' columns; the load, check and delete code later addresses those columns by
                    ' name.
                    oForm.Items.Item("foSAP").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    FormatGridSap()
                    FormatGridEcm()
                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex)
                End Try
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Entry point for this form's item events. Only item presses and choose-from-list events are
    ''' routed, and all other event types are ignored. Exceptions from the handlers are logged here
    ''' and do not reach the caller, and BubbleEvent is passed through unchanged.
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
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After the list closes, copies the CardCode of the first picked row into the bpfrom or bpto
    ''' field of "dt", and LoadFromSAP later turns those fields into range filters. Only row 0 is
    ''' used even when several rows are picked.
    ''' </summary>
    Private Shared Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                oCFLEvento = pVal
                Dim oCFL As SAPbouiCOM.ChooseFromList
                oCFL = oForm.ChooseFromLists.Item(oCFLEvento.ChooseFromListUID)

                Dim oDataTable As SAPbouiCOM.DataTable
                oDataTable = oCFLEvento.SelectedObjects
                ' Nothing here means no rows came back, for example when the list was closed
                ' without a choice, and the filter then keeps its previous value.
                If oDataTable Is Nothing Then
                    Exit Sub
                End If

                Select Case oCFLEvento.ChooseFromListUID

                    Case "cflbpfrom"
                        oForm.DataSources.DataTables.Item("dt").SetValue("bpfrom", 0, oDataTable.GetValue("CardCode", 0))
                    Case "cflbpto"
                        oForm.DataSources.DataTables.Item("dt").SetValue("bpto", 0, oDataTable.GetValue("CardCode", 0))
                End Select
            End If
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches button presses. Every handler except btnStop acts only on the after-action pass
    ''' through the empty BeforeAction branch, so no press is ever vetoed. btnStop has no such check
    ''' and clears running on both passes.
    ''' </summary>
    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            Select Case pVal.ItemUID
                Case "btnLoad"
                    If pVal.BeforeAction = True Then
                    Else
                        ' Pane level 1 is paired with the SAP grid and level 2 with the ECM grid,
                        ' matching Check, so Load refreshes whichever grid is shown; any other
                        ' pane level does nothing.
                        Select Case oForm.PaneLevel
                            Case "1"
                                LoadFromSAP()
                            Case "2"
                                LoadFromEcm()
                        End Select
                    End If
                Case "btnPrev"
                    If pVal.BeforeAction = True Then
                    Else
                        Dim dt As SAPbouiCOM.DataTable
                        dt = oForm.DataSources.DataTables.Item("dt")

                        Dim pageNum As Integer
                        ' Prev on page 1 stays on page 1, so it reloads page 1. An unreadable
                        ' value also becomes 1.
                        If Integer.TryParse(dt.GetValue("page", 0), pageNum) Then
                            If pageNum > 1 Then
                                pageNum = pageNum - 1
                            Else
                                pageNum = 1
                            End If
                        Else
                            pageNum = 1
                        End If
                        ' Example: page "3" becomes 2 and page "1" stays 1. The new page is
                        ' written to "dt" before LoadFromEcm reads it back from there.
                        dt.SetValue("page", 0, pageNum)

                        LoadFromEcm()
                    End If
                Case "btnNext"
                    If pVal.BeforeAction = True Then
                    Else
                        Dim dt As SAPbouiCOM.DataTable
                        dt = oForm.DataSources.DataTables.Item("dt")

                        Dim pageNum As Integer
                        ' Example: page "3" becomes 4, while "0", a negative number or text
                        ' becomes 1. There is no upper bound, so if the service returns an empty
                        ' list for a page past the end, LoadFromEcm reports No records found.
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

                        LoadFromEcm()
                    End If
                Case "btnStop"
                    ' Only sets the flag. The upload loop sees it before its next row, so the row
                    ' in progress still finishes, and the buttons are re-enabled by the upload's
                    ' own cleanup rather than here.
                    running = False
                Case "btnUpsert"
                    If pVal.BeforeAction = True Then
                    Else
                        ' The upload runs on a worker thread so the Stop button stays usable. The
                        ' controls are disabled here, before it starts, so a second press cannot
                        ' start another. Both the Finally in UpsertInEcm and Bw_RunWorkerCompleted
                        ' re-enable the controls.
                        SetControlsStatus(False)
                        ' The handlers are Shared methods, so the worker carries no form reference
                        ' and finds everything through formId.
                        Dim bw As New System.ComponentModel.BackgroundWorker
                        AddHandler bw.DoWork, AddressOf Bw_DoWork
                        AddHandler bw.RunWorkerCompleted, AddressOf Bw_RunWorkerCompleted
                        bw.RunWorkerAsync()
                    End If
                Case "btnDelete"
                    If pVal.BeforeAction = True Then
                    Else
                        DeleteAtEcm()
                    End If
                Case "btnChkAll"
                    If pVal.BeforeAction = True Then
                    Else
                        Check(True)
                    End If
                Case "btnUchkAll"
                    If pVal.BeforeAction = True Then
                    Else
                        Check(False)
                    End If
            End Select
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Calling SetControlsStatus(False) again sets running to True just
    ''' before UpsertInEcm starts reading it. Exceptions are caught and logged here, so
    ''' RunWorkerCompleted always sees a normal completion.
    ''' </summary>
    Private Shared Sub Bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            SetControlsStatus(False)
            UpsertInEcm()
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after DoWork ends, whether the upload finished, was stopped or failed, and re-enables
    ''' the controls, which also clears running.
    ''' </summary>
    Private Shared Sub Bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SetControlsStatus(True)
    End Sub

    ''' <summary>
    ''' Sets the Sel check box of every row in the grid of the current pane to "Y" or "N"; the form
    ''' is frozen while this happens so the grid redraws only once.
    ''' </summary>
    Private Shared Sub Check(value As Boolean)
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oDtGrid As SAPbouiCOM.DataTable
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            If oForm.PaneLevel = "1" Then
                oDtGrid = oForm.DataSources.DataTables.Item("dtgridsap")
            Else
                oDtGrid = oForm.DataSources.DataTables.Item("dtgridcc")
            End If

            ' Probes for the Sel column, because DataTable.Columns.Item throws when the grid was
            ' never formatted; in that case the method exits quietly, and the Finally still
            ' unfreezes the form.
            Try
                oDtGrid.Columns.Item("Sel")
            Catch ex As Exception
                Exit Sub
            End Try

            Dim txvalue As String
            If value Then
                txvalue = "Y"
            Else
                txvalue = "N"
            End If
            ' On an empty grid Rows.Count is 0, so the loop runs zero times.
            For i = 0 To oDtGrid.Rows.Count - 1
                oDtGrid.SetValue("Sel", i, txvalue)
            Next
        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

#End Region

#Region "Logic"

    ''' <summary>
    ''' Switches the screen between busy (False) and idle (True). Upsert, Delete, Load and item "2"
    ''' follow status, Stop gets the opposite, and running becomes Not status, so it is True exactly
    ''' while the screen is busy.
    ''' </summary>
    Private Shared Sub SetControlsStatus(status As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            oForm.Items.Item("btnUpsert").Enabled = status
            oForm.Items.Item("btnDelete").Enabled = status
            oForm.Items.Item("btnLoad").Enabled = status
            oForm.Items.Item("2").Enabled = status
            oForm.Items.Item("btnStop").Enabled = Not status

            running = Not status
            oForm.Freeze(False)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ECM grid with one page of customers from the service, using the page and perPage
    ''' fields of "dt". Each row is marked with whether a business partner with the same code exists
    ''' in the company database. Early Returns still pass through Finally, which releases the
    ''' recordset, unfreezes the form and re-enables the controls.
    ''' </summary>
    Private Shared Sub LoadFromEcm()
        Dim res As Valrabex.Common.FunctionResult

        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oDtGrid As SAPbouiCOM.DataTable
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim dtfilter As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")
            oDtGrid = oForm.DataSources.DataTables.Item("dtgridcc")
            rs = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Get page number and page size
            Dim pageNum As Integer, PerPage As Integer
            ' Example: page "0" or unreadable text becomes 1, perPage "100" stays 100, and perPage
            ' "-5" becomes 1. Only the local values are corrected, so "dt" keeps what was typed.
            If Integer.TryParse(dtfilter.GetValue("page", 0), pageNum) Then
                If pageNum <= 0 Then pageNum = 1
            Else
                pageNum = 1
            End If
            If Integer.TryParse(dtfilter.GetValue("perPage", 0), PerPage) Then
                If PerPage <= 0 Then PerPage = 1
            Else
                PerPage = 1
            End If

            'Cleaning the grid datadable
            oDtGrid.Rows.Clear()

            res = Valrabex.AvataxLogic.Ecm.EcmClient.CustomersFind(PerPage, pageNum)
            If Not res.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & res.error, "error")
                Return
            End If


            ' The cast relies on a successful result carrying a List(Of CustomerModel); TryCast
            ' yields Nothing for any other type.
            Dim customers As List(Of CustomerModel) = TryCast(res.returnObject, List(Of CustomerModel))
            If customers.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning")
                Return
            End If

            ' rown is the index of the row just appended, since exactly one row is added per
            ' customer.
            Dim rown As Integer
            rown = 0
            For Each customer As CustomerModel In customers
                oDtGrid.Rows.Add(1)
                oDtGrid.SetValue("Id", rown, customer.Id.ToString())

                ' Null fields are skipped, which leaves the new row's default value in that
                ' column.
                If customer.customerCode IsNot Nothing Then
                    oDtGrid.SetValue("Customer Code", rown, customer.customerCode)
                End If
                If customer.name IsNot Nothing Then
                    oDtGrid.SetValue("Name", rown, customer.name)
                End If
                If customer.createdDate IsNot Nothing Then
                    oDtGrid.SetValue("Created", rown, customer.createdDate)
                End If
                If customer.modifiedDate IsNot Nothing Then
                    oDtGrid.SetValue("Modified", rown, customer.modifiedDate)
                End If
                If customer.line1 IsNot Nothing Then
                    oDtGrid.SetValue("Address Line1", rown, customer.line1)
                End If
                If customer.line2 IsNot Nothing Then
                    oDtGrid.SetValue("Address Line2", rown, customer.line2)
                End If
                If customer.city IsNot Nothing Then
                    oDtGrid.SetValue("City", rown, customer.city)
                End If
                If customer.postalCode IsNot Nothing Then
                    oDtGrid.SetValue("Zip", rown, customer.postalCode)
                End If
                If customer.region IsNot Nothing Then
                    oDtGrid.SetValue("State", rown, customer.region)
                End If
                If customer.country IsNot Nothing Then
                    oDtGrid.SetValue("Country", rown, customer.country)
                End If
                If customer.emailAddress IsNot Nothing Then
                    oDtGrid.SetValue("Email", rown, customer.emailAddress)
                End If
                If customer.contactName IsNot Nothing Then
                    oDtGrid.SetValue("Contact", rown, customer.contactName)
                End If

                ' Runs one count query per customer against the company database. Quotes in the
                ' code are doubled for the SQL literal, a null code is queried as an empty string,
                ' and any count above 0 marks the row Yes.
                rs.DoQuery(String.Format(GlobalObjects.DbRes.GetString("BPCount"), If(customer.customerCode, "").Replace("'", "''")))
                If Convert.ToInt32(rs.Fields.Item(0).Value) > 0 Then
                    oDtGrid.SetValue("ExistsInSAP", rown, "Yes")
                Else
                    oDtGrid.SetValue("ExistsInSAP", rown, "No")
                End If

                rown += 1
            Next
            AvataxCommonBiz.SetStatusBarMessage("Ecm customers loaded", "success")
            Return
        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            GlobalFunctions.Util_ReleaseObject(rs)
            oForm.Freeze(False)

            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Defines the columns of "dtgridcc", which LoadFromEcm and DeleteAtEcm address by name, and
    ''' sets up how the ECM grid displays them. DataTable.Clear drops columns as well as rows, so
    ''' this method can rebuild from any state; the load methods afterwards clear only rows.
    ''' </summary>
    Private Shared Sub FormatGridEcm()

        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid
            oGrid = TryCast(oForm.Items.Item("gridcc").Specific, SAPbouiCOM.Grid)

            Dim oDtGrid As SAPbouiCOM.DataTable
            oDtGrid = oForm.DataSources.DataTables.Item("dtgridcc")
            oDtGrid.Clear()

            oDtGrid.Columns.Add("Sel", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 1)
            oDtGrid.Columns.Add("Result", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_Integer, 254)
            oDtGrid.Columns.Add("ExistsInSAP", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            oDtGrid.Columns.Add("Customer Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Created", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Modified", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Address Line1", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Address Line2", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("City", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Zip", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("State", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Country", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Contact", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

            'Set grid columns property
            oGrid.Columns.Item("Sel").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("RowsHeader").Width = 30
            oGrid.Columns.Item("Sel").Width = 30
            ' The loop starts at index 1, so only the grid column at index 0 stays editable and
            ' every later column becomes read-only.
            For j As Integer = 1 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(j).Editable = False
            Next j


            oGrid.Columns.Item("Result").TitleObject.Sortable = True
            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("ExistsInSAP").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer Code").TitleObject.Sortable = True
            oGrid.Columns.Item("Name").TitleObject.Sortable = True
            oGrid.Columns.Item("Created").TitleObject.Sortable = True
            oGrid.Columns.Item("Modified").TitleObject.Sortable = True
            oGrid.Columns.Item("Address Line1").TitleObject.Sortable = True
            oGrid.Columns.Item("Address Line2").TitleObject.Sortable = True
            oGrid.Columns.Item("City").TitleObject.Sortable = True
            oGrid.Columns.Item("Zip").TitleObject.Sortable = True
            oGrid.Columns.Item("State").TitleObject.Sortable = True
            oGrid.Columns.Item("Country").TitleObject.Sortable = True
            oGrid.Columns.Item("Email").TitleObject.Sortable = True
            oGrid.Columns.Item("Contact").TitleObject.Sortable = True

            Dim oeditcol As SAPbouiCOM.EditTextColumn
            oeditcol = TryCast(oGrid.Columns.Item("Customer Code"), SAPbouiCOM.EditTextColumn)
            'Set link to business partner
            oeditcol.LinkedObjectType = "2"

        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the SAP grid with business partners that match the filter fields of "dt" and marks
    ''' each one as present in ECM or not. It first pulls the whole ECM customer list, so each check
    ''' is an in-memory search instead of one service call per partner.
    ''' </summary>
    Private Shared Sub LoadFromSAP()
        Dim res As Valrabex.Common.FunctionResult
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim dtFilter As SAPbouiCOM.DataTable, oDtGrid As SAPbouiCOM.DataTable
        Dim sqlString As String = ""
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            dtFilter = oForm.DataSources.DataTables.Item("dt")
            oDtGrid = oForm.DataSources.DataTables.Item("dtgridsap")
            rs = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Cleaning the grid datadable
            oDtGrid.Rows.Clear()

            'Get all records from current enviroment for internal comparation
            res = Valrabex.AvataxLogic.Ecm.EcmClient.CustomersFind(1000, 1)
            If Not res.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & res.error, "error")
                Return
            End If

            'Choose query
            Dim customers As List(Of CustomerModel) = TryCast(res.returnObject, List(Of CustomerModel))
            ' A full page may be followed by more: read the next pages until one is not full.
            Dim page As Integer = 1
            ' Example: 2,350 ECM customers arrive as pages of 1000, 1000 and 350, so the loop
            ' fetches pages 2 and 3 and then stops. With exactly 1000 customers, page 2 is still
            ' fetched and ends the loop if it comes back with fewer rows.
            While TryCast(res.returnObject, List(Of CustomerModel)).Count = 1000
                page += 1
                res = Valrabex.AvataxLogic.Ecm.EcmClient.CustomersFind(1000, page)
                If Not res.succeed Then
                    AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & res.error, "error")
                    Return
                End If
                customers.AddRange(TryCast(res.returnObject, List(Of CustomerModel)))
            End While

            ' The base query text comes from the DbRes resource. Each filter below appends its own
            ' fragment after a space, so every fragment has to be valid SQL when placed after the
            ' base query.
            sqlString = String.Format(GlobalObjects.DbRes.GetString("BpEcmFind"))

            'Add filters
            If dtFilter.GetValue("bpfrom", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("BpEcmFilter1"), dtFilter.GetValue("bpfrom", 0).ToString.Replace("'", "''").Trim)
            End If
            If dtFilter.GetValue("bpto", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("BpEcmFilter2"), dtFilter.GetValue("bpto", 0).ToString.Replace("'", "''").Trim)
            End If
            ' Group and tax-status values are inserted exactly as chosen in the combos. The
            ' FilterNumberEqual and FilterStrEqual templates take the table, the column and the
            ' value, in that order.
            If dtFilter.GetValue("bpgroup", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterNumberEqual"), "OCRD", "GroupCode", dtFilter.GetValue("bpgroup", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("taxliable", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "VatStatus", dtFilter.GetValue("taxliable", 0).ToString.Trim)
            End If
            ' The active combo maps Y to frozenFor = N and N to frozenFor = Y; any other value,
            ' including empty, adds no condition.
            Select Case dtFilter.GetValue("active", 0).ToString.Trim
                Case "Y"
                    sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "frozenFor", "N")
                Case "N"
                    sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "frozenFor", "Y")
            End Select
            ' The property combos bpprop1 to bpprop12 map in order to columns QryGroup1 to
            ' QryGroup12, and an empty combo adds no condition.
            If dtFilter.GetValue("bpprop1", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup1", dtFilter.GetValue("bpprop1", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop2", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup2", dtFilter.GetValue("bpprop2", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop3", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup3", dtFilter.GetValue("bpprop3", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop4", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup4", dtFilter.GetValue("bpprop4", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop5", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup5", dtFilter.GetValue("bpprop5", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop6", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup6", dtFilter.GetValue("bpprop6", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop7", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup7", dtFilter.GetValue("bpprop7", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop8", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup8", dtFilter.GetValue("bpprop8", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop9", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup9", dtFilter.GetValue("bpprop9", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop10", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup10", dtFilter.GetValue("bpprop10", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop11", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup11", dtFilter.GetValue("bpprop11", 0).ToString.Trim)
            End If
            If dtFilter.GetValue("bpprop12", 0).ToString.Trim <> "" Then
                sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "QryGroup12", dtFilter.GetValue("bpprop12", 0).ToString.Trim)
            End If

            ' The remark filter applies only when filterRem is Y, ignoring case. Types E, N and L
            ' pick the equal, not-equal and like templates, and any other type adds nothing. The
            ' value is not trimmed, so spaces typed around it are kept.
            If dtFilter.GetValue("filterRem", 0).ToString.ToUpper.Trim = "Y" Then
                Select Case dtFilter.GetValue("filterRemTyp", 0).ToString.ToUpper.Trim
                    Case "E"
                        sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"), "OCRD", "Notes", dtFilter.GetValue("filterRemVal", 0).ToString.Replace("'", "''"))
                    Case "N"
                        sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrNotEqual"), "OCRD", "Notes", dtFilter.GetValue("filterRemVal", 0).ToString.Replace("'", "''"))
                    Case "L"
                        sqlString += " " + String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"), "OCRD", "Notes", dtFilter.GetValue("filterRemVal", 0).ToString.Replace("'", "''"))
                End Select
            End If

            ' An empty result leaves the recordset at EoF, so the loop adds no rows and the grid
            ' stays empty.
            rs.DoQuery(sqlString)
            rs.MoveFirst()

            Dim RowCount As Integer = 0
            While Not rs.EoF
                Dim customerExistsEcm As Boolean
                ' Searches the ECM list linearly for each partner. Under Option Compare Text this
                ' = comparison ignores case, so codes that differ only in letter case count as a
                ' match.
                If (From x As CustomerModel In customers
                Where x.customerCode = rs.Fields.Item("CardCode").Value.ToString.Trim).Count > 0 Then
                    customerExistsEcm = True
                Else
                    customerExistsEcm = False
                End If

                ' When existscc is Y, partners missing from ECM are skipped. The cursor advances
                ' but RowCount does not, so the grid rows stay contiguous.
                If dtFilter.GetValue("existscc", 0).ToString.Trim = "Y" And customerExistsEcm = False Then
                    rs.MoveNext()
                Else
                    oDtGrid.Rows.Add(1)
                    If customerExistsEcm = True Then
                        oDtGrid.SetValue("ExistsInEcm", RowCount, "Yes")
                    Else
                        oDtGrid.SetValue("ExistsInEcm", RowCount, "No")
                    End If
                    oDtGrid.SetValue("Code", RowCount, rs.Fields.Item("CardCode").Value.ToString.Trim)
                    oDtGrid.SetValue("Name", RowCount, rs.Fields.Item("CardName").Value.ToString.Trim)
                    oDtGrid.SetValue("Contact Person", RowCount, rs.Fields.Item("CntctPrsn").Value.ToString.Trim)
                    oDtGrid.SetValue("Email", RowCount, rs.Fields.Item("E_Mail").Value.ToString.Trim)
                    oDtGrid.SetValue("Fax", RowCount, rs.Fields.Item("Fax").Value.ToString.Trim)
                    oDtGrid.SetValue("Street", RowCount, rs.Fields.Item("Street").Value.ToString.Trim)
                    oDtGrid.SetValue("City", RowCount, rs.Fields.Item("City").Value.ToString.Trim)
                    oDtGrid.SetValue("State", RowCount, rs.Fields.Item("State").Value.ToString.Trim)
                    oDtGrid.SetValue("Zip", RowCount, rs.Fields.Item("ZipCode").Value.ToString.Trim)
                    oDtGrid.SetValue("Country", RowCount, rs.Fields.Item("Country").Value.ToString.Trim)

                    ' The cursor advances in both branches; leaving it out of either branch would
                    ' make the loop read the same record forever.
                    rs.MoveNext()
                    RowCount = RowCount + 1
                End If
            End While
            AvataxCommonBiz.SetStatusBarMessage("SAP customers loaded", "success")

            Return
        Catch ex As Exception
            ' The built SQL is logged before the exception, so the fragment that caused the error
            ' can be seen.
            Logger.Log.Info(sqlString)
            Logger.Ex(ex)
        Finally
            GlobalFunctions.Util_ReleaseObject(rs)
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Defines the "dtgridsap" columns that LoadFromSAP, UpsertInEcm and Check address by name, and
    ''' sets up how the SAP grid displays them.
    ''' </summary>
    Private Shared Sub FormatGridSap()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid
            oGrid = TryCast(oForm.Items.Item("gridsap").Specific, SAPbouiCOM.Grid)

            Dim oDtGrid As SAPbouiCOM.DataTable
            oDtGrid = oForm.DataSources.DataTables.Item("dtgridsap")
            oDtGrid.Clear()

            oDtGrid.Columns.Add("Sel", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 1)
            oDtGrid.Columns.Add("Result", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("ExistsInEcm", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            oDtGrid.Columns.Add("Data match", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 3)
            oDtGrid.Columns.Add("Contact Person", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Phone", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Fax", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Street", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("City", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("State", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Zip", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDtGrid.Columns.Add("Country", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

            'Set grid columns property
            oGrid.Columns.Item("Sel").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("RowsHeader").Width = 30
            oGrid.Columns.Item("Sel").Width = 30
            oGrid.Columns.Item("Code").TitleObject.Sortable = True
            oGrid.Columns.Item("Result").TitleObject.Sortable = True
            oGrid.Columns.Item("Name").TitleObject.Sortable = True
            oGrid.Columns.Item("Sel").TitleObject.Sortable = True
            oGrid.Columns.Item("ExistsInEcm").TitleObject.Sortable = True
            oGrid.Columns.Item("Data match").TitleObject.Sortable = True
            oGrid.Columns.Item("Contact Person").TitleObject.Sortable = True
            oGrid.Columns.Item("Email").TitleObject.Sortable = True
            oGrid.Columns.Item("Phone").TitleObject.Sortable = True
            oGrid.Columns.Item("Fax").TitleObject.Sortable = True
            oGrid.Columns.Item("Street").TitleObject.Sortable = True
            oGrid.Columns.Item("City").TitleObject.Sortable = True
            oGrid.Columns.Item("State").TitleObject.Sortable = True
            oGrid.Columns.Item("Zip").TitleObject.Sortable = True
            oGrid.Columns.Item("Country").TitleObject.Sortable = True
            ' The loop starts at index 1, so only the grid column at index 0 stays editable and
            ' every later column becomes read-only.
            For j As Integer = 1 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(j).Editable = False
            Next j
            Dim oeditcol As SAPbouiCOM.EditTextColumn
            oeditcol = TryCast(oGrid.Columns.Item("Code"), SAPbouiCOM.EditTextColumn)
            'Set link to business partner
            oeditcol.LinkedObjectType = "2"
        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each checked row of the SAP grid to ECM as a customer built from the business partner
    ''' record, optionally with exposure zones attached. The outcome is written to that row's Result
    ''' cell. The method runs on the worker thread and reads running before every row, so Stop ends
    ''' it between rows.
    ''' </summary>
    Private Shared Sub UpsertInEcm()
        Dim res As Valrabex.Common.FunctionResult

        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oDtCustomers As SAPbouiCOM.DataTable
        Dim i As Integer
        Dim expzon As Boolean, expzonbt As Boolean
        Dim showCompleted As Boolean = True
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            Dim dtFilter As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt") 'Form filter
            oDtCustomers = oForm.DataSources.DataTables.Item("dtgridsap")

            ' Both flags are read once before the loop, so changing them during an upload does not
            ' affect that upload.
            expzon = dtFilter.GetValue("expzon", 0).ToString.Trim.ToUpper = "Y"
            expzonbt = dtFilter.GetValue("expzonbt", 0).ToString.Trim.ToUpper = "Y"

            ' Rows are read from an XML snapshot of the grid, so selections made after this point
            ' are not seen. The Result of XML row i is written back to DataTable row i, which
            ' relies on the two having the same order.
            Dim gridXml As String = oDtCustomers.GetAsXML
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(gridXml)
            Dim rowsDoc As New XmlDocument
            ' Importing the Rows element into its own document makes the Row search below run on
            ' that subtree only. Matching by local name ignores any namespace in the XML.
            Dim rowsNode As XmlNode = rowsDoc.ImportNode(xmlDoc.SelectSingleNode("//*[local-name()='Rows']"), True)

            Dim nodes As XmlNodeList = rowsNode.SelectNodes(".//*[local-name()='Row']")

            ' Zones are fetched once for the whole run and reused for every customer.
            res = Valrabex.AvataxLogic.Ecm.EcmClient.ExposureZonesGetAll()
            Dim exposureZones As List(Of ExposureZoneModel)
            exposureZones = TryCast(res.returnObject, List(Of ExposureZoneModel))

            For i = 0 To nodes.Count - 1
                Dim node As XmlNode = nodes(i)
                If Not running Then Exit For 'This condition permits stop button to work

                ' The selection value is trimmed and upper-cased before the comparison, so "y"
                ' also counts as checked.
                If GetDtGridCellData(node, "Sel").ToUpper <> "Y" Then Continue For

                ' Builds the customer from the database by CardCode. On failure the error goes to
                ' Result and the row is skipped, but the run continues.
                res = CustomerModelGet(GetDtGridCellData(node, "Code"))

                If Not res.succeed Then
                    oDtCustomers.SetValue("Result", i, res.error)
                    Continue For
                End If

                Dim customer As CustomerModel = TryCast(res.returnObject, CustomerModel)

                ' Zones are attached only when at least one of the two flags is on, and both flags
                ' are passed on to the zone-setting call.
                If expzon = True Or expzonbt = True Then
                    res = Valrabex.AvataxLogic.Ecm.EcmData.CustomerModelSetExposureZones(exposureZones, customer, expzon, expzonbt)
                    If Not res.succeed Then
                        oDtCustomers.SetValue("Result", i, res.error)
                        Continue For
                    End If
                End If

                ' Only a failed add clears showCompleted. Failures earlier in the row write Result
                ' but still allow the final Operation completed message.
                res = Valrabex.AvataxLogic.Ecm.EcmClient.CustomerAdd(customer)
                ' The form is frozen around each Result write so the grid redraws once per row.
                oForm.Freeze(True)
                If Not res.succeed Then
                    showCompleted = False
                    oDtCustomers.SetValue("Result", i, "Error:  " + res.error)
                Else
                    oDtCustomers.SetValue("Result", i, "Customer saved to ECM")
                End If

                oForm.Freeze(False)
            Next

            If showCompleted = True Then
                AvataxCommonBiz.SetStatusBarMessage("Operation completed", "success")
            End If

        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            oForm.Freeze(False)

            SetControlsStatus(True)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the trimmed Value of the Cell whose ColumnUid equals colId inside one Row node of a
    ''' DataTable GetAsXML document. colId is placed inside a quoted XPath literal, so it cannot
    ''' contain an apostrophe. If the column is missing, SelectSingleNode returns Nothing and the
    ''' call throws NullReferenceException.
    ''' </summary>
    Public Shared Function GetDtGridCellData(node As XmlNode, colId As String) As String
        Return node.SelectSingleNode("Cells/Cell/ColumnUid[text()='" + colId + "']").ParentNode.SelectSingleNode("Value").InnerText.Trim
    End Function

    ''' <summary>
    ''' Reads one business partner with the BpEcmGet query and maps its columns into a new
    ''' CustomerModel tagged with the configured company id. The result wraps either the model or
    ''' the caught exception, and Finally releases the recordset in both cases.
    ''' </summary>
    Private Shared Function CustomerModelGet(cardCode As String) As Valrabex.Common.FunctionResult
        Dim functionReturnValue As New Valrabex.Common.FunctionResult

        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim sqlString As String
        Try
            rs = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Quotes in the code are doubled so the value stays inside the SQL literal.
            sqlString = String.Format(GlobalObjects.DbRes.GetString("BpEcmGet"), cardCode.Replace("'", "''"))
            rs.DoQuery(sqlString)

            rs.MoveFirst()

            ' The model is built from the current row after MoveFirst. Phone1 goes to phoneNumber
            ' and State to region, while the other fields use the same columns LoadFromSAP shows.
            Dim customer As New CustomerModel
            customer.companyId = Valrabex.AvataxLogic.AvataxSettings.CompanyId
            customer.customerCode = rs.Fields.Item("CardCode").Value.ToString.Trim
            customer.name = rs.Fields.Item("CardName").Value.ToString.Trim
            customer.contactName = rs.Fields.Item("CntctPrsn").Value.ToString.Trim
            customer.line1 = rs.Fields.Item("Street").Value.ToString.Trim
            customer.phoneNumber = rs.Fields.Item("Phone1").Value.ToString.Trim
            customer.city = rs.Fields.Item("City").Value.ToString.Trim
            customer.postalCode = rs.Fields.Item("ZipCode").Value.ToString.Trim
            customer.emailAddress = rs.Fields.Item("E_Mail").Value.ToString.Trim
            customer.faxNumber = rs.Fields.Item("Fax").Value.ToString.Trim
            customer.country = rs.Fields.Item("Country").Value.ToString.Trim
            customer.region = rs.Fields.Item("State").Value.ToString.Trim

            functionReturnValue.SetSucceed(customer)
            Return functionReturnValue
        Catch ex As Exception
            Logger.Ex(ex)
            functionReturnValue.SetFailed(ex)
            Return functionReturnValue
        Finally
            GlobalFunctions.Util_ReleaseObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' After the user confirms, deletes at ECM each checked row of the ECM grid by its Customer
    ''' Code. Each row gets its own Result text, and an error on one row does not stop the rest. The
    ''' Operation completed message appears once the loop ends, even when some rows failed.
    ''' </summary>
    Private Shared Sub DeleteAtEcm()
        Dim res As Valrabex.Common.FunctionResult

        Dim oForm As SAPbouiCOM.Form = Nothing

        ' Only a return of 1, the first button ("Yes"), continues. The question comes before the
        ' controls are disabled, so answering No leaves the screen unchanged.
        If HandleSAPB1.SBO_Application.MessageBox("Confirm to delete selected customers at ECM", 4, "Yes", "No") <> 1 Then
            Exit Sub
        End If

        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim oDtCustomers As SAPbouiCOM.DataTable
            oDtCustomers = oForm.DataSources.DataTables.Item("dtgridcc")

            For i = 0 To oDtCustomers.Rows.Count - 1
                If oDtCustomers.GetValue("Sel", i) <> "Y" Then
                    Continue For
                End If

                ' The Customer Code column is filled by LoadFromEcm, so the ECM grid has to be
                ' loaded before anything can be deleted.
                res = Valrabex.AvataxLogic.Ecm.EcmClient.CustomerDelete(oDtCustomers.GetValue("Customer Code", i))
                If Not res.succeed Then
                    oDtCustomers.SetValue("Result", i, "Error: " + res.error)
                Else
                    oDtCustomers.SetValue("Result", i, "Customer deleted at ECM")
                End If
            Next
            AvataxCommonBiz.SetStatusBarMessage("Operation completed", "success")
        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            oForm.Freeze(False)

            SetControlsStatus(True)
        End Try
    End Sub

#End Region

End Class
