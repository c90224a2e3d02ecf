' Provides a business-one form that lists certificates fetched through CertCaptureClient, either
' all of them or only those of one chosen business partner. MenuEvent creates or shows the form,
' and FormatGridForCertificates rebuilds the grid table "dtgrid" before each load.
' LoadFromCertCaptureCertificates reads the partner code from row 0 of the one-row table "dt",
' which Event_ChooseFromList fills, and adds one grid row per certificate. A press on a View link
' opens that certificate's preview link. Every helper looks the form up again by formId, so they
' only work while the form is open; Option Compare Text makes this file's string comparisons
' case-insensitive.
Option Compare Text

Imports Valrabex.Common
Imports Valrabex.AvataxLogic.CertCapture
Imports Newtonsoft.Json.Linq
Imports SAPbouiCOM

Public Class frmCertCaptureCertificates

    ''' <summary>
    ''' UID that the XML definition must give the form; every lookup in this class goes through it,
    ''' and MenuEvent silently gives up if the loaded form has another UID.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_CC_CERT"
    Private Shared certCaptureCountries As JArray = Nothing
    Private Shared certCaptureStates As JArray = Nothing

#Region "MenuEvent"
    ''' <summary>
    ''' Acts only after SAP has handled the menu click, and only one instance of the form is kept.
    ''' </summary>
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        If pVal.BeforeAction = False Then

            Dim oForm As SAPbouiCOM.Form

            Try
                ' Forms.Item throws when no form with this UID exists, so the outer Catch is the
                ' path that creates the form on first use.
                oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    ' Creates the form from its XML definition; the lookup below then confirms it
                    ' appeared under formId.
                    GlobalFunctions.LoadXmlObject("VALRABEX_AvataxCertCaptCertificates")

                    Try
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    ' "dt" needs exactly one row, because the partner field is always read and
                    ' written at row 0.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add(1)

                    ' Builds the grid columns before the form is first shown, so the empty grid
                    ' already has its final layout.
                    FormatGridForCertificates()

                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "")
                End Try
            End Try

        End If

    End Sub
#End Region

#Region "EventHandler"
    ''' <summary>
    ''' Routes only item presses, choose-from-list and matrix link presses; other event types are
    ''' ignored, and errors are logged without changing BubbleEvent.
    ''' </summary>
    Public Shared Sub Main_Events(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Event_MatrixLinkPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "")
        End Try

    End Sub


    ''' <summary>
    ''' For a press on the View column, the link type is switched to "-1" for the before-action
    ''' pass, the preview is opened from the certificate Id, and the after-action pass sets the type
    ''' back to "2", the value FormatGridForCertificates gives the column.
    ''' </summary>
    Private Shared Sub Event_MatrixLinkPressed(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            If pVal.ItemUID = "grid" Then
                If pVal.ColUID = "View" Then
                    Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    Dim viewColumn As EditTextColumn = TryCast(CType(oForm.Items.Item(pVal.ItemUID).Specific, SAPbouiCOM.Grid).Columns.Item("View"), SAPbouiCOM.EditTextColumn)
                    If pVal.BeforeAction Then
                        viewColumn.LinkedObjectType = "-1"
                        ' pVal.Row is the grid row; the grid gives the dtgrid row shown there, which differs once the grid is sorted.
                        Dim certId As String = CType(oForm.DataSources.DataTables.Item("dtgrid").GetValue("Id", CType(oForm.Items.Item(pVal.ItemUID).Specific, SAPbouiCOM.Grid).GetDataTableRowIndex(pVal.Row)), String)
                        ' Runs synchronously inside the event, so SAP waits until the preview
                        ' request has finished.
                        PreviewCertificate(certId)
                    Else
                        viewColumn.LinkedObjectType = "2"
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Handles the partner list only after the selection is made; a Nothing SelectedObjects, as
    ''' when no choice is returned, leaves "dt" unchanged.
    ''' </summary>
    Private Shared Sub Event_ChooseFromList(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            If pVal.BeforeAction = False Then
                Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                Dim oDTable As SAPbouiCOM.DataTable

                Dim oCFLEvento As IChooseFromListEvent = pVal
                Dim oCFL As IChooseFromList = oForm.ChooseFromLists.Item(oCFLEvento.ChooseFromListUID)
                oDTable = oCFLEvento.SelectedObjects
                If oDTable Is Nothing Then Exit Sub

                If oCFLEvento.ChooseFromListUID = "cflbp" Then
                    ' Only the first selected partner is used; its CardCode becomes the filter
                    ' that the next load reads from "dt" row 0.
                    oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, oDTable.GetValue("CardCode", 0))
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' All three buttons act after SAP's own processing; a before-action press does nothing here.
    ''' </summary>
    Private Shared Sub Event_ItemPressed(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            Select Case pVal.ItemUID
                Case "btnLoad"
                    If pVal.BeforeAction = False Then
                        LoadFromCertCaptureCertificates()
                    End If
                Case "btnChkAll"
                    If pVal.BeforeAction = False Then Check(True)
                Case "btnUchkAll"
                    If pVal.BeforeAction = False Then Check(False)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "")
        End Try

    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' Sets the "Sel" checkbox of every loaded row to "Y" or "N", with the form frozen so it is not
    ''' redrawn once per row; an empty grid is left as is.
    ''' </summary>
    Private Shared Sub Check(value As Boolean)
        Dim oDTable As SAPbouiCOM.DataTable
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            oDTable = oForm.DataSources.DataTables.Item("dtgrid")
            Dim sValue As String = If(value, "Y", "N")

            For i As Integer = 0 To oDTable.Rows.Count - 1
                oDTable.SetValue("Sel", i, sValue)
            Next
        Catch ex As Exception
            Logger.Ex(ex, "")
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Disables the load button and item "2" while a remote call runs; both callers restore them in
    ''' their Finally blocks.
    ''' </summary>
    Private Shared Sub SetControlsStatus(status As Boolean)

        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            oForm.Items.Item("btnLoad").Enabled = status
            oForm.Items.Item("2").Enabled = status
            oForm.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex, "")
        End Try


    End Sub

    ''' <summary>
    ''' Clear drops rows and columns alike, so this both defines the layout and empties the previous
    ''' result; LoadFromCertCaptureCertificates calls it before every fetch.
    ''' </summary>
    Private Shared Sub FormatGridForCertificates()

        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            Dim oDTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")

            oDTable.Clear()

            'Add tables
            oDTable.Columns.Add("Sel", BoFieldsType.ft_AlphaNumeric, 1)
            ' Holds the certificate id that Event_MatrixLinkPressed later passes to
            ' PreviewCertificate.
            oDTable.Columns.Add("Id", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("View", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Customer Number", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Signed Date", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Expiration Date", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("File Name", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Valid", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Verified", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Exempt Perc.", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Status", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Exposure Zone", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("State", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Country", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Expected Exempt Reason", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Applied Exempt Reason", BoFieldsType.ft_AlphaNumeric, 254)
            oDTable.Columns.Add("Document Type", BoFieldsType.ft_AlphaNumeric, 254)

            'Set columns properties
            oGrid.Columns.Item("Sel").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("RowsHeader").Width = 30
            oGrid.Columns.Item("Sel").Width = 30

            ' Starts at index 1, so the column at index 0, the first one added ("Sel"), stays
            ' editable and can be ticked.
            For i As Integer = 1 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next

            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("View").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer Number").TitleObject.Sortable = True
            oGrid.Columns.Item("Signed Date").TitleObject.Sortable = True
            oGrid.Columns.Item("Expiration Date").TitleObject.Sortable = True
            oGrid.Columns.Item("File Name").TitleObject.Sortable = True
            oGrid.Columns.Item("Valid").TitleObject.Sortable = True
            oGrid.Columns.Item("Verified").TitleObject.Sortable = True
            oGrid.Columns.Item("Exempt Perc.").TitleObject.Sortable = True
            oGrid.Columns.Item("Status").TitleObject.Sortable = True
            oGrid.Columns.Item("Exposure Zone").TitleObject.Sortable = True
            oGrid.Columns.Item("State").TitleObject.Sortable = True
            oGrid.Columns.Item("Country").TitleObject.Sortable = True
            oGrid.Columns.Item("Expected Exempt Reason").TitleObject.Sortable = True
            oGrid.Columns.Item("Applied Exempt Reason").TitleObject.Sortable = True
            oGrid.Columns.Item("Document Type").TitleObject.Sortable = True

            ' Linked object type "2" gives these cells a link arrow; in SAP Business One, 2 is the
            ' business partner object, matching the partner code in Customer Number.
            TryCast(oGrid.Columns.Item("View"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
            TryCast(oGrid.Columns.Item("Customer Number"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
        Catch ex As Exception
            Logger.Ex(ex, "")
        Finally
            oForm.Freeze(False)
        End Try


    End Sub

    ''' <summary>
    ''' Controls are disabled and the form frozen for the whole fetch; the Finally block undoes both
    ''' on every exit, including the early Exit Sub paths.
    ''' </summary>
    Private Shared Sub LoadFromCertCaptureCertificates()

        Dim response As FunctionResult
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oDTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")
            Dim oDTableGrid As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")

            ' The grid is emptied before the request, so a failed or empty response leaves no
            ' stale rows.
            FormatGridForCertificates()

            ' A blank or spaces-only partner code means load every certificate; any other code
            ' narrows the request to that customer.
            If oDTable.GetValue("bp", 0).ToString.Trim = "" Then
                ' .Result blocks the UI thread until the request completes; an exception from the
                ' task lands in the Catch below and is logged.
                response = CertCaptureClient.CertificatesGetAll().Result
            Else
                response = CertCaptureClient.CertificatesFromCustomerGet(oDTable.GetValue("bp", 0).ToString.Trim).Result
            End If

            If Not response.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting customers: " & response.error, "error", "", False, False)
                Exit Sub
            End If

            Dim listCerts As JArray
            ' The two calls return different shapes: the full list is wrapped in an object under
            ' "data", while the per-customer call returns a bare array.
            If oDTable.GetValue("bp", 0).ToString.Trim = "" Then
                listCerts = TryCast(TryCast(response.returnObject, JObject)("data"), JArray)
            Else
                listCerts = TryCast(response.returnObject, JArray)
            End If

            ' An empty list ends with a warning and leaves the grid empty but with its columns in
            ' place.
            If listCerts.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Exit Sub
            End If

            'Load the certificates in the grid
            Dim count As Integer = 0
            For Each cert As JObject In listCerts
                ' Each Rows.Add(1) appends one row at index count; for example, the third
                ' certificate is written to row 2.
                oDTableGrid.Rows.Add(1)
                oDTableGrid.SetValue("Id", count, cert("id").ToString)
                oDTableGrid.SetValue("View", count, "View")
                ' Copies the filter rather than a field of the certificate, so this cell is empty
                ' when all certificates are loaded.
                oDTableGrid.SetValue("Customer Number", count, oDTable.GetValue("bp", 0).ToString.Trim)
                oDTableGrid.SetValue("Signed Date", count, cert("signed_date").ToString)
                oDTableGrid.SetValue("Expiration Date", count, cert("expiration_date").ToString)
                oDTableGrid.SetValue("File Name", count, cert("filename").ToString)
                oDTableGrid.SetValue("Valid", count, cert("valid").ToString)
                oDTableGrid.SetValue("Verified", count, cert("verified").ToString)
                oDTableGrid.SetValue("Exempt Perc.", count, cert("exmpt_percent").ToString)
                ' Nested objects can be JSON null; in that case the cell is skipped and keeps its
                ' empty value.
                If cert("status").Type <> JTokenType.Null Then oDTableGrid.SetValue("Status", count, cert("status")("name").ToString)
                If cert("exposure_zone").Type <> JTokenType.Null Then
                    oDTableGrid.SetValue("Exposure Zone", count, cert("exposure_zone")("name").ToString)
                    ' State and country are read only inside a non-null exposure zone, and each
                    ' may itself be null.
                    If cert("exposure_zone")("state").Type <> JTokenType.Null Then oDTableGrid.SetValue("State", count, cert("exposure_zone")("state")("name").ToString)
                    If cert("exposure_zone")("country").Type <> JTokenType.Null Then oDTableGrid.SetValue("Country", count, cert("exposure_zone")("country")("name").ToString)
                End If
                If cert("expected_tax_code").Type <> JTokenType.Null Then oDTableGrid.SetValue("Expected Exempt Reason", count, cert("expected_tax_code")("name").ToString)
                If cert("actual_tax_code").Type <> JTokenType.Null Then oDTableGrid.SetValue("Applied Exempt Reason", count, cert("actual_tax_code")("name").ToString)
                If cert("document_type").Type <> JTokenType.Null Then oDTableGrid.SetValue("Document Type", count, cert("document_type")("name").ToString)
                count += 1
            Next

            ' Reached only when every row was written; an exception part way leaves the rows
            ' already added and logs the error instead.
            AvataxCommonBiz.SetStatusBarMessage("CertCapture certificates loaded", "success", "", False, False)

        Catch ex As Exception
            Logger.Ex(ex, "")
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches a preview for one certificate id and opens the returned link, with the controls
    ''' disabled and the form frozen until the Finally block.
    ''' </summary>
    Private Shared Sub PreviewCertificate(certId As String)

        Dim response As FunctionResult
        Dim oForm As SAPbouiCOM.Form = Nothing

        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            response = CertCaptureClient.CertificatePreview(certId).Result

            If Not response.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting certificate preview: " & response.error, "error", "", False, False)
                Exit Sub
            End If

            ' Process.Start passes the "preview_link" value to the operating system, which opens
            ' it with the default handler for that kind of address.
            Process.Start(TryCast(response.returnObject, JObject)("preview_link").ToString)

        Catch ex As Exception
            Logger.Ex(ex, "")
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

#End Region

End Class
