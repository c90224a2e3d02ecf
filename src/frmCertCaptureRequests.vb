' Shows the CertCapture requests held by the Avatax service in a read-only SAP Business One grid.
' MenuEvent brings the form forward, or loads it from its XML definition and builds the grid
' columns once through FormatGrid. Main_Events routes button presses: Load fetches every request
' through CertCaptureClient and fills the shared "dtgrid" data table, and New opens the
' new-request form. Loading needs the columns that FormatGrid created, and while it runs the
' form's buttons are disabled through SetControlsStatus. Option Compare Text makes the string
' comparisons in this class ignore case, including the Select Case on item IDs.
Option Compare Text

Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex.AvataxLogic.CertCapture
Imports Newtonsoft.Json.Linq
Imports Valrabex.Common

Public Class frmCertCaptureRequests

    ''' <summary>
    ''' Every lookup of the open form uses this ID, so it must match the form UID defined in the
    ''' loaded XML.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_CC_REQ"

    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' Acts only after the menu action. Forms.Item throws when no form with this ID is open, so
        ' the Catch branch is the path for first opening.
        If pVal.BeforeAction Then Return

        Dim oForm As SAPbouiCOM.Form

        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Visible = True
        Catch
            Try
                GlobalFunctions.LoadXmlObject("VALRABEX_AvataxCertCaptReq")
                Try
                    ' If the XML load does not yield a form with this ID, the menu click ends
                    ' without any message.
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                Catch ex As Exception
                    Return
                End Try
                ' Runs only when the form is newly created, so a form that is already open never
                ' gets its columns added a second time.
                FormatGrid()
                oForm.Visible = True
            Catch ex As Exception
                Logger.Ex(ex)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Handles only item-pressed events. Exceptions are logged and not passed back to the caller.
    ''' </summary>
    Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            Select Case pVal.ItemUID
                Case "btnLoad"
                    ' Both buttons act on the after-event, once the press itself has completed.
                    If pVal.BeforeAction Then Return
                    LoadFromCertCaptureRequests()
                Case "btnNew"
                    If pVal.BeforeAction Then Return
                    frmCertCaptureNewRequest.OpenForm()
            End Select
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passing False disables the three buttons during a load, and passing True enables them again.
    ''' Freeze keeps the form from repainting between the changes.
    ''' </summary>
    Private Shared Sub SetControlsStatus(status As Boolean)

        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            oForm.Items.Item("btnLoad").Enabled = status
            oForm.Items.Item("btnNew").Enabled = status
            oForm.Items.Item("2").Enabled = status

            oForm.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears dtgrid and defines ten text columns of 254 characters each. The column lookups by
    ''' name further down depend on the grid displaying dtgrid's columns.
    ''' </summary>
    Private Shared Sub FormatGrid()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)

        Try

            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid

            oGrid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)

            Dim oDt As SAPbouiCOM.DataTable

            oDt = oForm.DataSources.DataTables.Item("dtgrid")
            oDt.Clear()

            oDt.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Created", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Status", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Delivery Method", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Cover Letters Only", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Return date", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Customer", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Customer Name", SAPbouiCOM.BoFieldsType.ft_Text, 254)
            oDt.Columns.Add("Cover Letter", SAPbouiCOM.BoFieldsType.ft_Text, 254)

            oGrid.Columns.Item("RowsHeader").Width = 30

            ' Makes every column, the row header included, read-only.
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next

            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("Created").TitleObject.Sortable = True
            oGrid.Columns.Item("Status").TitleObject.Sortable = True
            oGrid.Columns.Item("Delivery Method").TitleObject.Sortable = True
            oGrid.Columns.Item("Cover Letters Only").TitleObject.Sortable = True
            oGrid.Columns.Item("Email").TitleObject.Sortable = True
            oGrid.Columns.Item("Return date").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer Name").TitleObject.Sortable = True
            oGrid.Columns.Item("Cover Letter").TitleObject.Sortable = True

            ' Gives Customer cells a link arrow to the record of linked object type "2" for the
            ' number shown.
            TryCast(oGrid.Columns.Item("Customer"), EditTextColumn).LinkedObjectType = "2"

        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            ' Unfreezes the form even when formatting fails.
            oForm.Freeze(False)
        End Try

    End Sub

    Private Shared Sub LoadFromCertCaptureRequests()
        Dim response As FunctionResult
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim dt As SAPbouiCOM.DataTable
        Dim row As Integer
        Dim requests As JArray

        Try
            ' Controls are disabled and the form frozen before anything else, and the Finally
            ' block undoes both on every exit, including the early Returns.
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            dt = oForm.DataSources.DataTables.Item("dtgrid")
            ' Clears only the rows, so the columns built by FormatGrid remain.
            dt.Rows.Clear()

            ' .Result waits on the request task, which blocks the UI thread until the service
            ' answers.
            response = CertCaptureClient.RequestsGetAll().Result

            If Not response.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting requests:  " & response.error, "error")
                Return
            End If

            Dim responseJson = TryCast(response.returnObject, JObject)

            ' The reply is read as a JSON object whose "data" member holds the array of requests.
            requests = TryCast(responseJson("data"), JArray)

            If requests.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning")
                Return
            End If

            ' Rows.Add appends a row, so row always indexes the row just added. For example, the
            ' third request in the array fills row 2.
            row = 0
            For Each item As JObject In requests
                dt.Rows.Add()
                dt.SetValue("Id", row, item("id").ToString())
                dt.SetValue("Created", row, item("created").ToString())
                dt.SetValue("Status", row, item("status").ToString())
                dt.SetValue("Cover Letters Only", row, item("cover_letters_only").ToString())
                dt.SetValue("Delivery Method", row, item("delivery_method").ToString())
                dt.SetValue("Email", row, item("email_address").ToString())
                dt.SetValue("Return date", row, item("return_date").ToString())

                ' A blank customer token leaves both customer cells empty. Otherwise the nested
                ' customer_number and name values are read.
                If (item("customer").ToString().Trim() <> "") Then
                    dt.SetValue("Customer", row, item("customer")("customer_number").ToString())
                    dt.SetValue("Customer Name", row, item("customer")("name").ToString())
                End If

                ' The cover letter's title is filled in only when its token is not blank.
                If (item("cover_letter").ToString().Trim() <> "") Then
                    dt.SetValue("Cover Letter", row, item("cover_letter")("title").ToString())
                End If

                row += 1
            Next

            AvataxCommonBiz.SetStatusBarMessage("CertCapture cover letters loaded", "success")

        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            ' Reached even after a failed or empty load, so the form is always unfrozen and its
            ' buttons re-enabled.
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

End Class
