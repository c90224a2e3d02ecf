Option Compare Text
Imports Avalara.AvaTax.RestClient
Imports SAPbouiCOM
Imports Valrabex
Imports Valrabex.Common
Imports Valrabex.AvataxLogic
''' <summary>
''' Windows Forms-style handler for the bulk business-partner address form in the SAP Business One
''' client. It filters partner addresses into the "dtgrid" grid, then runs AvaTax validation or
''' tax-code/entity-use-code updates on the checked rows on a worker thread. The worker and the UI
''' share state only through row 0 of the "dt" table and the form items.
''' </summary>
Public Class frmAvataxBulkBpAddressValidator


#Region "Attributes"


    ''' <summary>
    ''' Rebuilt at the start of each run from the rows whose Sel is "Y". Each model keeps its grid
    ''' row index, so results are written back to the row it came from.
    ''' </summary>
    Private gAddressesList As List(Of AvataxLogic.Models.AddressValidationModel)
    ''' <summary>
    ''' Count of selected rows in the current run. It is shown with gCountActualRow as "Line X from
    ''' Y".
    ''' </summary>
    Private gCountTotalRows As Integer
    Private gCountActualRow As Integer
    Private gProcessThread As Threading.Thread
    ''' <summary>
    ''' Copied from the chkTaxCode checkbox when a run starts. It is read by both
    ''' BulkValidateAddress and BulkValidateProcess.
    ''' </summary>
    Private oFlagMustUpdateTaxCode As Boolean
    ''' <summary>
    ''' Copied from the chkEntity checkbox when a run starts. When true, gEuCode is passed to the
    ''' partner update calls.
    ''' </summary>
    Private oFlagMustUpdateEntity As Boolean
    ''' <summary>
    ''' Assigned only when chkEntity is "Y". Otherwise it keeps the value from an earlier run.
    ''' </summary>
    Private gEuCode As String


#End Region
#Region "Menu Event"
    ''' <summary>
    ''' Acts only after the menu action. It shows the form if it is already open; otherwise it
    ''' builds and initializes it from XML in the Catch path.
    ''' </summary>
    Public Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim cmbList As New List(Of SAPbouiCOM.ComboBox)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            Try
                If CheckUserHasPermission("AvataxBulkAddress") = False Then
                    SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Exit Sub
                End If
                ' Forms.Item throws when no form with this UID is open. That exception is what
                ' sends control to the Catch block, which creates the form.
                oForm = SBO_Application.Forms.Item("VALRABEX_ATX_BPBV")
                oForm.Visible = True
            Catch
                Try
                    Call LoadXmlObject("VALRABEX_AvaTaxBulkBpAddressValidator")
                    Try
                        oForm = SBO_Application.Forms.Item("VALRABEX_ATX_BPBV")
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    ' Creates the single row of "dt" that holds every filter and control value;
                    ' all other code reads row 0. A flag of 2 means idle, which is what
                    ' Event_FormClose requires before closing. A flag of 0 means running, and 1
                    ' means a stop was requested.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add()
                    oForm.DataSources.DataTables.Item("dt").SetValue("flag", 0, 2)
                    oForm.DataSources.DataTables.Item("dt").SetValue("chkValidate", 0, "Y")
                    ' Under USA localization the tax-code input items are disabled. Under any
                    ' other localization they are enabled.
                    Select Case SapCompanyLocalization
                        Case CompanyLocalization.USA
                            oForm.Items.Item("txttaxcode").Enabled = False
                            oForm.Items.Item("34").Enabled = False
                        Case Else
                            oForm.Items.Item("txttaxcode").Enabled = True
                            oForm.Items.Item("34").Enabled = True
                    End Select
                    ComboData.LoadAddressTypes(oForm.Items.Item("cmbAddType").Specific, True)
                    ComboData.LoadBPtypes(oForm.Items.Item("cmbBPtype").Specific, True)
                    ComboData.LoadActiveOrNot(oForm.Items.Item("cmbActive").Specific, True)

                    ComboData.LoadBPGroups(oForm.Items.Item("cmbbpgrp").Specific, "")
                    ' The form starts in OK mode so that Event_ChooseFromList can switch it to
                    ' update mode after a selection.
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "", True)

                End Try
            End Try
        End If

    End Sub
#End Region
#Region "Global Events"
    ''' <summary>
    ''' Routes close, button and choose-from-list events to their handlers. All other event types
    ''' are ignored.
    ''' </summary>
    Public Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_FORM_CLOSE
                    Event_FormClose(FormUID, pVal, BubbleEvent)
                Case BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)

        End Try
    End Sub

#End Region

#Region "Item Events"
    Private Sub Event_FormClose(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            If pVal.BeforeAction Then
                ' A flag other than 2 means a run is active (0) or a stop was asked for but not
                ' yet seen by the loop (1). Setting BubbleEvent to False cancels the close.
                If SBO_Application.Forms.Item(FormUID).DataSources.DataTables.Item("dt").GetValue("flag", 0) <> 2 Then
                    BubbleEvent = False
                    AvataxCommonBiz.SetStatusBarMessage("Form cannot be closed while processing. Stop the process or wait until it finish.", "error", "Event_FormClose", False, False)
                End If

            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)

        End Try
    End Sub

    Private Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form
            Dim oDataTable As SAPbouiCOM.DataTable
            Dim row As Integer
            Select Case pVal.ItemUID
                Case "btnLoad"

                    If Not pVal.BeforeAction Then
                        Exit Sub
                    End If
                    ' Reacts only in the before-action phase. It rebuilds the grid from the
                    ' current filters.
                    LoadAddress()

                Case "btnDo"
                    If Not pVal.BeforeAction Then
                        Exit Sub
                    End If
                    ' The run goes on its own thread so this event returns at once. The loop and
                    ' the buttons then talk only through the "dt" flag.
                    Dim t As New Threading.Thread(AddressOf BulkValidateAddress)
                    t.Start()

                Case "btnStop"
                    oForm = SBO_Application.Forms.Item(FormUID)
                    oDataTable = oForm.DataSources.DataTables.Item("dt")
                    ' The loop in BulkValidateAddress checks this flag before each address. The
                    ' address in progress therefore finishes before the run stops and the flag
                    ' becomes 2.
                    oDataTable.SetValue("flag", 0, 1)

                Case "btnChkAll"
                    oForm = SBO_Application.Forms.Item(FormUID)
                    oDataTable = oForm.DataSources.DataTables.Item("dtgrid")
                    ' Freezing the form during the loop avoids a redraw for every row changed.
                    oForm.Freeze(True)
                    For row = 0 To oDataTable.Rows.Count - 1
                        oDataTable.SetValue("Sel", row, "Y")
                    Next
                    oForm.Freeze(False)
                Case "btnCleAll"
                    oForm = SBO_Application.Forms.Item(FormUID)
                    oDataTable = oForm.DataSources.DataTables.Item("dtgrid")
                    oForm.Freeze(True)
                    For row = 0 To oDataTable.Rows.Count - 1
                        oDataTable.SetValue("Sel", row, "N")
                    Next
                    oForm.Freeze(False)

            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)

        End Try
    End Sub

    ''' <summary>
    ''' After a selection, chosen partners are copied into "dtBP", which LoadAddress turns into the
    ''' CardCode filter. The "bp" field shows the name for one partner or "Multiple selection" for
    ''' several.
    ''' </summary>
    Private Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                Dim oForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)
                Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                oCFLEvento = pVal
                Dim sCFL_ID As String
                sCFL_ID = oCFLEvento.ChooseFromListUID
                Dim oCFL As SAPbouiCOM.ChooseFromList
                oCFL = oForm.ChooseFromLists.Item(sCFL_ID)
                Dim oDataTable As SAPbouiCOM.DataTable = Nothing
                oDataTable = oCFLEvento.SelectedObjects
                ' SelectedObjects is Nothing when the list is closed without a choice. In that
                ' case nothing is changed.
                If oDataTable Is Nothing Then Exit Sub
                Select Case sCFL_ID
                    Case "CFL_BP"
                        oForm.DataSources.DataTables.Item("dtBP").CopyFrom(oDataTable)
                        If oDataTable.Rows.Count > 1 Then
                            oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, "Multiple selection")
                        ElseIf oDataTable.Rows.Count = 1 Then
                            oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, oDataTable.GetValue("CardName", 0))
                        End If
                    Case "CFL_TAX"
                        ' Only the first selected tax code is taken.
                        oForm.DataSources.DataTables.Item("dt").SetValue("taxcode", 0, oDataTable.GetValue("Code", 0))


                End Select

                If oForm.Mode = BoFormMode.fm_OK_MODE Then oForm.Mode = BoFormMode.fm_UPDATE_MODE

            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)

        End Try
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Gathers filter values from "dtBP" and "dt", fills "dtgrid" through QueryAddresses, then sets
    ''' up the grid columns. The form stays frozen until Finally, including on error.
    ''' </summary>
    Private Sub LoadAddress()
        Dim row As Integer
        Dim oForm = SBO_Application.Forms.Item("VALRABEX_ATX_BPBV")
        Dim odt As SAPbouiCOM.DataTable
        Dim filter As New bulkBpAddressFiltersVO
        Dim i As Integer
        Dim grd As SAPbouiCOM.Grid
        Try
            oForm.Freeze(True)

            odt = oForm.DataSources.DataTables.Item("dtBP")

            With filter
                .CardCode = ""
                If odt.Rows.Count > 0 Then
                    For row = 0 To odt.Rows.Count - 1
                        With filter
                            ' Each code is quoted and followed by ", ". For example, C1 and C2
                            ' give "'C1', 'C2', ", and the trailing two characters are cut below
                            ' to leave "'C1', 'C2'" for the FilterIn fragment.
                            .CardCode &= "'" & odt.GetValue("CardCode", row) & "', "
                        End With

                    Next
                    .CardCode = .CardCode.Substring(0, .CardCode.Length - 2)
                End If

                odt = oForm.DataSources.DataTables.Item("dt")

                .AdresType = odt.GetValue("addtype", 0)
                .BPGroup = odt.GetValue("bpgroup", 0)
                .activeBP = odt.GetValue("active", 0)
                .BPtype = odt.GetValue("BPtype", 0)
                ' Keeps only the first character of the chosen address type. That character is
                ' compared as a string against CRD1.AdresType in the query.
                If .AdresType.Length > 0 Then
                    .AdresType = .AdresType.Substring(0, 1)
                End If
                .Address = odt.GetValue("addname", 0)
                .Street = odt.GetValue("street", 0)
                .ZipCode = odt.GetValue("zip", 0)
                .City = odt.GetValue("city", 0)
                .State = odt.GetValue("state", 0)
                .Country = odt.GetValue("country", 0)
                .TaxCode = odt.GetValue("taxcode", 0)
                .Since = odt.GetValue("since", 0)
                ' The query result is loaded straight into the grid's data table.
                .DT = oForm.DataSources.DataTables.Item("dtgrid")
            End With

            QueryAddresses(filter)

            grd = oForm.Items.Item("gridAddr").Specific

            ' Column 0 becomes the selection checkbox. Column 1 links to object type "2", the
            ' business partner object, so its arrow opens the partner.
            grd.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            CType(grd.Columns.Item(1), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
            ' Every column after the checkbox is read-only, so only the selection can be edited in
            ' the grid.
            For i = 1 To grd.Columns.Count - 1
                grd.Columns.Item(i).Editable = False
            Next


        Catch ex As Exception
            Logger.Ex(ex, "", True)

        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Starts from the BPAddressFind resource and appends one fragment per non-blank filter. Each
    ''' fragment comes from a format resource filled with table, column and value. The Since date,
    ''' when not Date.MinValue, is formatted as MM/dd/yy into BPAddressFilterValDateLE.
    ''' </summary>
    Private Sub QueryAddresses(ByRef pFilters As bulkBpAddressFiltersVO)
        Dim sql As String = ""
        Try
            ' Runs before any filter value is placed into the SQL text.
            pFilters.WatchSqlInjection()
            With pFilters
                sql = GlobalObjects.DbRes.GetString("BPAddressFind") & IIf(.CardCode.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterIn"),
                    "OCRD", "CardCode", .CardCode)) & IIf(.AdresType.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrEqual"),
                    "CRD1", "AdresType", .AdresType)) & IIf(.BPGroup.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterNumberEqual"),
                    "OCRD", "GroupCode", .BPGroup)) & IIf(.Address.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "Address", .Address)) & IIf(.Street.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "Street", .Street)) & IIf(.ZipCode.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "ZipCode", .ZipCode)) & IIf(.City.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "City", .City)) & IIf(.State.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "State", .State)) & IIf(.Country.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "Country", .Country)) & IIf(.TaxCode.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "CRD1", "TaxCode", .TaxCode)) &
                     IIf(.BPtype.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "OCRD", "CardType", .BPtype)) & IIf(.activeBP.Trim = "", "",
                     String.Format(GlobalObjects.DbRes.GetString("FilterStrLike"),
                    "OCRD", "frozenFor", .activeBP)) & IIf(.Since = Date.MinValue, "",
                     String.Format(GlobalObjects.DbRes.GetString("BPAddressFilterValDateLE"),
                    Format(.Since, "MM/dd/yy")))


            End With
            ' When the text ends in "AND", those four characters are removed. For example, "...
            ' WHERE A=1 AND" becomes "... WHERE A=1". Option Compare Text makes this comparison
            ' case-insensitive. Text shorter than four characters makes Substring throw, which the
            ' Catch block below handles.
            If Trim(sql).Substring(Trim(sql).Length - 4).Trim = "AND" Then
                sql = sql.Substring(0, Trim(sql).Length - 4)
            End If

            ' Replaces the contents of the target data table with the query result.
            pFilters.DT.ExecuteQuery(sql)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' The SQL text is logged next to the exception so that a failing query can be
            ' inspected.
            Logger.Log.Info(sql)
            AvataxCommonBiz.SetStatusBarMessage("Error getting addresses. " & ex.Message, "error", "QueryAddresses", False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passing False (run in progress) disables process, close and load and enables stop. Passing
    ''' True does the reverse.
    ''' </summary>
    Private Sub SetButtonsStatus(ByVal pState As Boolean)
        Try
            Dim oForm = SBO_Application.Forms.Item("VALRABEX_ATX_BPBV")
            oForm.Items.Item("btnDo").Enabled = pState
            oForm.Items.Item("2").Enabled = pState
            oForm.Items.Item("btnLoad").Enabled = pState
            oForm.Items.Item("btnStop").Enabled = Not pState
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of the worker thread started by btnDo. It snapshots the selected rows and gets
    ''' one AvaTax client. It then processes the addresses in order, checking the stop flag before
    ''' each. On every exit path, Finally re-enables the buttons.
    ''' </summary>
    Public Sub BulkValidateAddress()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oDT As SAPbouiCOM.DataTable
        Dim oDTSource As SAPbouiCOM.DataTable
        Dim oSt As StaticText

        Try
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_BPBV")
            oDTSource = oForm.DataSources.DataTables.Item("dtgrid")
            oDT = oForm.DataSources.DataTables.Item("dt")
            ' Marks the run as active. Event_FormClose refuses to close until the flag returns to
            ' 2.
            oDT.SetValue("flag", 0, 0)
            oSt = oForm.Items.Item("lblStatus").Specific
            If oDT.GetValue("chkTaxCode", 0).ToString = "Y" Then
                oFlagMustUpdateTaxCode = True
            Else
                oFlagMustUpdateTaxCode = False
            End If
            If oDT.GetValue("chkEntity", 0).ToString = "Y" Then
                gEuCode = oDT.GetValue("entityUseCode", 0).ToString
                oFlagMustUpdateEntity = True
            Else
                oFlagMustUpdateEntity = False
            End If
            gAddressesList = New List(Of AvataxLogic.Models.AddressValidationModel)
            SetButtonsStatus(False)
            gCountTotalRows = 0
            gCountActualRow = 0
            ' The selection is read once here. Ticking or clearing rows later does not change this
            ' run.
            For i As Integer = 0 To oDTSource.Rows.Count - 1
                If oDTSource.GetValue("Sel", i) = "Y" Then
                    Dim item As New AvataxLogic.Models.AddressValidationModel
                    item.row = i
                    item.addressCode = oDTSource.GetValue("Address", i)
                    item.cardCode = oDTSource.GetValue("BPCode", i)
                    item.addressType = oDTSource.GetValue("AdresType", i)
                    item.req = New AvataxLogic.Models.AvataxAddressRequestModel
                    item.req.Line1 = (oDTSource.GetValue("Street", i))
                    item.req.City = (oDTSource.GetValue("City", i))
                    item.req.Country = (oDTSource.GetValue("Country", i))
                    item.req.PostalCode = (oDTSource.GetValue("ZipCode", i))
                    item.req.Region = (oDTSource.GetValue("State", i))
                    gCountTotalRows += 1
                    gAddressesList.Add(item)
                End If
            Next
            Dim status As String = ""
            Dim msg As String


            ' The client is fetched once and reused for every address. If it fails, the run ends
            ' before any row is touched.
            Dim funcResult = AvataxCommon.AvataxClientGet()
            If Not funcResult.succeed Then
                oDT.SetValue("flag", 0, 2)
                oSt.Caption = status & "Process stopped. Failed to get avatax client"
                SetButtonsStatus(True)
                Exit Sub
            End If
            Dim oClient As AvaTaxClient = funcResult.returnObject

            For Each item In gAddressesList
                If oDT.GetValue("flag", 0) = 0 Then
                    gCountActualRow += 1
                    status = "Line " & gCountActualRow & " from " & gCountTotalRows & ". "
                    ' With validation on, each address is resolved and updated and its Result
                    ' column is set. With validation off, only tax code or entity use code are
                    ' updated when asked for, and Result is left as it was.
                    If oDT.GetValue("chkValidate", 0).ToString = "Y" Then
                        oSt.Caption = status & "Validating address."
                        BulkValidateProcess(oForm, item, oDTSource, oClient)
                        oForm.Freeze(True)
                        oSt.Caption = status & "Updating BP address."
                        ' "Success" requires both validation and the partner update to succeed. A
                        ' validation failure always gives "Failed".
                        If item.validationSucceed And item.updateSucceed Then
                            oDTSource.SetValue("Result", item.row, "Success")
                        Else
                            oDTSource.SetValue("Result", item.row, "Failed")
                        End If
                        oForm.Freeze(False)
                    Else
                        If oFlagMustUpdateTaxCode Or oFlagMustUpdateEntity Then
                            ' Wait blocks the worker until the update completes, so addresses are
                            ' handled strictly one at a time.
                            AvataxLogic.AddressValidation.BpAddressTaxCodeEuCodeUpdate(item, oFlagMustUpdateTaxCode, oFlagMustUpdateEntity, gEuCode).Wait()
                        End If
                    End If
                    msg = (item.updateMessage & " " & item.validationMessage)
                    ' The combined message is cut to its first 100 characters. For example, a
                    ' 130-character message keeps characters 1 to 100.
                    If msg.Length() > 100 Then msg = msg.Substring(0, 100)

                    oForm.Freeze(True)
                    oDTSource.SetValue("Message", item.row, msg)
                    oForm.Freeze(False)

                Else
                    ' Reached when btnStop has set the flag to 1. Setting it to 2 lets the form
                    ' close again.
                    oDT.SetValue("flag", 0, 2)
                    oSt.Caption = status & "Process stopped."
                    SetButtonsStatus(True)
                    Exit Sub

                End If
            Next
            ' Reached only when every selected address was processed without a stop.
            oSt.Caption = status & "Process completed."
            oDT.SetValue("flag", 0, 2)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' oDT is still Nothing if the form lookup failed. Otherwise the flag is reset to 2 so
            ' the form can be closed after an error.
            If oDT IsNot Nothing Then oDT.SetValue("flag", 0, 2)
            oForm?.Freeze(False)
        Finally
            SetButtonsStatus(True)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves one address with the shared client. If that fails, it records the error and still
    ''' applies the requested tax-code or entity updates. If it succeeds, it writes the validated
    ''' address to the grid and then updates the partner address. Exceptions are logged, and the
    ''' item keeps whatever results were set before them.
    ''' </summary>
    Private Sub BulkValidateProcess(ByVal form As SAPbouiCOM.Form, ByVal item As AvataxLogic.Models.AddressValidationModel, ByRef oDTSource As SAPbouiCOM.DataTable, ByVal client As AvaTaxClient)
        Try
            Dim functionResult = TaxBiz.ResolveAddress(item.req, client)
            item.validationSucceed = functionResult.succeed
            If Not functionResult.succeed Then
                item.validationMessage = "Validation failed. " & functionResult.error
                ' On a failed validation, the update flags still apply through the same call used
                ' when validation is off.
                If oFlagMustUpdateTaxCode Or oFlagMustUpdateEntity Then
                    AvataxLogic.AddressValidation.BpAddressTaxCodeEuCodeUpdate(item, oFlagMustUpdateTaxCode, oFlagMustUpdateEntity, gEuCode).Wait()
                End If
                Exit Sub
            End If
            item.validationMessage = "Validation succeed. "
            item.resp = functionResult.returnObject
            SetValidatedAddressToGrid(form, item, oDTSource)
            AvataxLogic.AddressValidation.BpAddressUpdate(item, oFlagMustUpdateTaxCode, oFlagMustUpdateEntity, gEuCode).Wait()

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the first validated address in the response into the Result columns of the item's
    ''' row. Any failure, such as an empty validatedAddresses list, marks the update as failed,
    ''' stores the message and unfreezes the form.
    ''' </summary>
    Private Sub SetValidatedAddressToGrid(ByVal form As SAPbouiCOM.Form, ByRef item As AvataxLogic.Models.AddressValidationModel, ByRef dt As SAPbouiCOM.DataTable)
        Try
            Dim valAddress As ValidatedAddressInfo
            valAddress = item.resp.validatedAddresses(0)
            form.Freeze(True)
            dt.SetValue("ResultStreet", item.row, valAddress.line1)
            dt.SetValue("ResultZIP", item.row, valAddress.postalCode)
            dt.SetValue("ResultCity", item.row, valAddress.city)
            dt.SetValue("ResultState", item.row, valAddress.region)
            dt.SetValue("ResultCountry", item.row, valAddress.country)
            form.Freeze(False)
        Catch ex As Exception
            item.updateSucceed = False
            item.updateMessage = ex.Message()
            Logger.Ex(ex, "", True)
            form.Freeze(False)
        End Try
    End Sub

#End Region

End Class
