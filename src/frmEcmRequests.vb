' Lists e-certificate (CertExpress) invitation requests from AvaTax in a read-only, sortable grid.
' MenuEvent checks the user's permission, then re-shows the open form or builds it from XML. Only
' a newly built form goes through FormatGrid, so the data table columns are defined once, when the
' form is created. Pressing btnLoad runs LoadFromEcmRequests, which disables the buttons, fetches
' every request and writes one grid row per request. Pressing btnNew opens frmEcmNewRequest.
' FormatGrid and LoadFromEcmRequests share the same column names as keys, so any rename must be
' made in both.
Option Compare Text

Public Class frmEcmRequests

#Region "Declarations"

    Private Shared formId As String = "VALRABEX_ATX_ECM_REQ"

#End Region

#Region "Menu Event"

    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Runs only after SAP has processed the menu click.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            Try
                ' The permission is checked on every menu use, before the form lookup, so a user
                ' without it cannot re-show an open form either.
                If Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxCertCapture") = False Then
                    HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    Exit Sub
                End If
                ' A failed lookup falls into the Catch branch, which creates the form.
                oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    GlobalFunctions.LoadXmlObject("VALRABEX_EcmReq")

                    Try
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        ' If the form still cannot be found after loading the XML, the method
                        ' stops here without logging anything.
                        Exit Sub
                    End Try

                    ' Runs only for a newly created form, so a re-shown form keeps its columns and
                    ' rows.
                    FormatGrid()

                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If
    End Sub

#End Region

#Region "Item Event"

    Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Only item presses are handled here; BubbleEvent is left unchanged.
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            Select Case pVal.ItemUID
                Case "btnLoad"
                    ' Acts only on the after-action event.
                    If pVal.BeforeAction Then Exit Sub
                    LoadFromEcmRequests()
                Case "btnNew"
                    If pVal.BeforeAction Then Exit Sub
                    frmEcmNewRequest.OpenForm()
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region


#Region "Data Load"

    ''' <summary>
    ''' LoadFromEcmRequests calls this with False before the remote call and with True when it
    ''' finishes. This blocks btnLoad, btnNew and item "2" while a load is running.
    ''' </summary>
    Private Shared Sub SetControlsStatus(ByVal status As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            oForm.Items.Item("btnLoad").Enabled = status
            oForm.Items.Item("btnNew").Enabled = status
            oForm.Items.Item("2").Enabled = status

            oForm.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub FormatGrid()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            Dim dtGrid As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            ' Clear removes the columns as well as the rows, so every column is added again below.
            dtGrid.Clear()

            ' Each name serves as both the grid column UID and the key passed to SetValue in
            ' LoadFromEcmRequests.
            dtGrid.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Status", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Delivery Method", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Cover Letters Only", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Customer", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Customer Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dtGrid.Columns.Add("Cover Letter", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)


            ' Sets the width of the grid's row header column.
            oGrid.Columns.Item("RowsHeader").Width = 30

            For index As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(index).Editable = False
            Next

            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("Status").TitleObject.Sortable = True
            oGrid.Columns.Item("Delivery Method").TitleObject.Sortable = True
            oGrid.Columns.Item("Cover Letters Only").TitleObject.Sortable = True
            oGrid.Columns.Item("Email").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer").TitleObject.Sortable = True
            oGrid.Columns.Item("Customer Name").TitleObject.Sortable = True
            oGrid.Columns.Item("Cover Letter").TitleObject.Sortable = True

            Dim colCustomerId As SAPbouiCOM.EditTextColumn = TryCast(oGrid.Columns.Item("Customer"), SAPbouiCOM.EditTextColumn)
            ' Makes cells in the Customer column link to SAP object type "2", so a linked record
            ' can be opened from the grid.
            colCustomerId.LinkedObjectType = "2"
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    Private Shared Sub LoadFromEcmRequests()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim result As Valrabex.Common.FunctionResult
        Dim dtGrid As SAPbouiCOM.DataTable
        Dim i As Integer

        Try
            ' Disabled before the remote call and re-enabled in Finally, so the buttons come back
            ' on every exit path.
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            dtGrid = oForm.DataSources.DataTables.Item("dtgrid")
            ' Each load replaces the previous rows instead of appending to them.
            dtGrid.Rows.Clear()

            result = Valrabex.AvataxLogic.Ecm.EcmClient.RequestsGetAll()
            ' TryCast yields Nothing if returnObject is not this list type; the list is used only
            ' after succeed has been checked.
            Dim certExpressInvitations As List(Of Avalara.AvaTax.RestClient.CertExpressInvitationModel) = TryCast(result.returnObject, List(Of Avalara.AvaTax.RestClient.CertExpressInvitationModel))
            If result.succeed = False Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting requests:  " & result.[error], "error", "", False, False)
                ' Exit Sub inside Try still runs Finally, so the form unfreezes and the controls
                ' are re-enabled.
                Exit Sub
            End If

            ' An empty result leaves the grid cleared and shows a warning.
            If certExpressInvitations.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Exit Sub
            End If

            i = 0
            For Each request As Avalara.AvaTax.RestClient.CertExpressInvitationModel In certExpressInvitations
                dtGrid.Rows.Add(1)
                ' Rows.Add(1) appends one row, so i is that row's index: the first request fills
                ' row 0, the second row 1.
                dtGrid.SetValue("Id", i, request.id.ToString)
                dtGrid.SetValue("Status", i, request.emailStatus.ToString)
                dtGrid.SetValue("Cover Letters Only", i, request.coverLettersOnly.ToString)
                dtGrid.SetValue("Delivery Method", i, request.deliveryMethod.ToString)
                dtGrid.SetValue("Email", i, request.recipient.ToString)

                ' The customer and the cover letter are optional. Their cells stay empty when they
                ' are absent.
                If request.customer IsNot Nothing Then
                    dtGrid.SetValue("Customer", i, request.customer.customerCode.ToString)
                    dtGrid.SetValue("Customer Name", i, request.customer.name.ToString)
                End If
                If request.coverLetter IsNot Nothing Then
                    dtGrid.SetValue("Cover Letter", i, request.coverLetter.title.ToString)
                End If

                i += 1
            Next

            AvataxCommonBiz.SetStatusBarMessage("ECM requests loaded", "success", "", False, False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Exit Sub
        Finally
            ' Runs on success, on the early exits and after an exception alike.
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

#End Region

End Class
