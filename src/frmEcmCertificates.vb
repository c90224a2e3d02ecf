' Shows a SAP Business One form that lists exemption certificates fetched through Ecm.EcmClient,
' either all of them or those of one business partner, and opens any listed certificate's file as
' a PDF. MenuEvent opens the form or shows it again, and prepares two data tables. "dt" holds a
' one-row business partner filter that the choose-from-list fills in, and "dtgrid" backs the grid.
' Main_Events routes item events: the load button rebuilds and refills dtgrid, the two check
' buttons set every row's Sel flag, and pressing a View link downloads and opens that row's file.
' Every method looks the form up again by formId, and the longer calls freeze the form and disable
' controls, undoing both in Finally blocks.
Option Compare Text

Imports SAPbouiCOM
Imports Valrabex.Common
Imports Valrabex.AvataxLogic
Imports Avalara.AvaTax.RestClient
Imports System.IO

Public Class frmEcmCertificates
    ''' <summary>
    ''' ID under which the form loaded from the VALRABEX_EcmCertificates XML is looked up; every
    ''' method uses it instead of keeping a form reference.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_ECM_CERT"

#Region "MENU_EVENTS"
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Work is done only in the after-action pass of the menu click.
        If pVal.BeforeAction Then
            Return
        End If

        Dim objForm As Form

        Try
            ' Without the AvataxCertCapture permission the form is neither opened nor shown.
            If Not Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxCertCapture") Then
                HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                Return
            End If

            'get form object
            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            ' Forms.Item throws when no form with formId is open, so reaching this line means the
            ' form already exists and only needs to be brought back into view; the first opening
            ' happens in the Catch below.
            objForm.Visible = True
        Catch
            ' First opening: load the form definition, then look the form up by formId again.
            Try
                'load form
                GlobalFunctions.LoadXmlObject("VALRABEX_EcmCertificates")

                Try
                    objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                Catch ex As Exception
                    ' If the XML did not produce a form with formId, nothing else can be set up,
                    ' so the method quits without logging.
                    Return
                End Try

                ' Row 0 of "dt" must exist before Event_ChooseFromList writes "bp" into it and
                ' before LoadFromEcmCertificates reads it.
                objForm.DataSources.DataTables.Item("dt").Rows.Add(1)
                ' Builds the empty grid columns, so headers show before the first load.
                FormatGridForCertificates()
                objForm.Visible = True
            Catch ex As Exception
                Logger.Ex(ex, "", True)
            End Try
        End Try
    End Sub
#End Region

#Region "MAIN_EVENTS"
    ''' <summary>
    ''' Only item-pressed, choose-from-list and link-pressed events are handled; any other event
    ''' type passes through untouched.
    ''' </summary>
    Public Shared Sub Main_Events(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    Event_MatrixLinkPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#Region "Matrix Events"
    Private Shared Sub Event_MatrixLinkPressed(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            ' Only links in the grid's View column trigger a preview; Customer Code links are left
            ' to SAP's default handling.
            If pVal.ItemUID = "grid" AndAlso pVal.ColUID = "View" Then
                Dim objForm As Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                Dim grid As Grid = CType(objForm.Items.Item(pVal.ItemUID).Specific, Grid)

                Dim link As EditTextColumn = TryCast(grid.Columns.Item("View"), EditTextColumn)

                If pVal.BeforeAction Then
                    link.LinkedObjectType = "-1" 'to disable redirect to another form
                    ' GetDataTableRowIndex maps the clicked grid row to its dtgrid row, which can
                    ' differ from the grid row after the user sorts a column. The Id read there is
                    ' the certificate id written by LoadFromEcmCertificates.
                    PreviewCertificate(CStr(objForm.DataSources.DataTables.Item("dtgrid").GetValue("Id", grid.GetDataTableRowIndex(pVal.Row))))
                Else
                    link.LinkedObjectType = "2" 'to come back to the original form
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
#End Region

#Region "Choose From List Events"
    Private Shared Sub Event_ChooseFromList(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                Dim objForm As Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                Dim objChooseFromListEvent As IChooseFromListEvent = CType(pVal, IChooseFromListEvent)
                Dim objChooseFromList As ChooseFromList = objForm.ChooseFromLists.Item(objChooseFromListEvent.ChooseFromListUID)
                Dim objDataTable As SAPbouiCOM.DataTable = objChooseFromListEvent.SelectedObjects

                ' SelectedObjects is Nothing when the user closes the list without choosing
                ' anything.
                If objDataTable Is Nothing Then
                    Return
                End If

                If objChooseFromListEvent.ChooseFromListUID = "cflbp" Then 'Business partner
                    ' Only the first selected row's CardCode is kept; it becomes the filter that
                    ' LoadFromEcmCertificates reads from row 0.
                    objForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, objDataTable.GetValue("CardCode", 0))
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
#End Region

#Region "Item Pressed Events"
    Private Shared Sub Event_ItemPressed(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim objForm As Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            ' All three buttons act only in the after-action pass, so SAP's own press handling
            ' runs first.
            Select Case pVal.ItemUID
                Case "btnLoad"
                    If pVal.BeforeAction Then
                        Return
                    End If

                    LoadFromEcmCertificates()

                Case "btnChkAll"
                    If pVal.BeforeAction Then
                        Return
                    End If

                    Check(True)

                Case "btnUchkAll"
                    If pVal.BeforeAction Then
                        Return
                    End If

                    Check(False)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
#End Region
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Sets every row's checkbox in dtgrid, checking them for True and clearing them for False; it
    ''' has no effect on an empty grid.
    ''' </summary>
    Private Shared Sub Check(value As Boolean)
        Dim objForm As Form = Nothing
        Dim dt As DataTable

        Try
            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)

            objForm.Freeze(True)

            dt = objForm.DataSources.DataTables.Item("dtgrid")
            ' The checkbox column stores "Y" for checked and "N" for unchecked.
            Dim status As String = If(value, "Y", "N")

            For index As Integer = 0 To dt.Rows.Count - 1
                dt.SetValue("Sel", index, status)
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            objForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Enables or disables the load button and item "2" together; the load and preview methods call
    ''' it with False before their work and with True in Finally.
    ''' </summary>
    Private Shared Sub SetControlsStatus(status As Boolean)
        Dim objForm As SAPbouiCOM.Form

        Try
            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)

            objForm.Freeze(True)

            objForm.Items.Item("btnLoad").Enabled = status
            objForm.Items.Item("2").Enabled = status

            objForm.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Resets dtgrid to the fixed certificate column set with no rows and sets grid display
    ''' options; LoadFromEcmCertificates calls it before each fill.
    ''' </summary>
    Private Shared Sub FormatGridForCertificates()
        Dim objForm As Form = HandleSAPB1.SBO_Application.Forms.Item(formId)

        Try
            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)

            objForm.Freeze(True)

            Dim grid As Grid = TryCast(objForm.Items.Item("grid").Specific, Grid)
            Dim dt As DataTable = objForm.DataSources.DataTables.Item("dtgrid")

            ' Clear empties the table and the full column set is then added again, so each call
            ' leaves dtgrid with exactly these columns and zero rows.
            dt.Clear()

            dt.Columns.Add("Sel", BoFieldsType.ft_AlphaNumeric, 1)
            dt.Columns.Add("Id", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("View", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Customer Code", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Signed Date", BoFieldsType.ft_Date, 254)
            dt.Columns.Add("Expiration Date", BoFieldsType.ft_Date, 254)
            dt.Columns.Add("File Name", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Valid", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Verified", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Exempt Perc.", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Status", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Exposure Zone", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("State", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Country", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Exempt Reason", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Validated Exempt Reason", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Business Type", BoFieldsType.ft_AlphaNumeric, 254)

            ' The grid's columns follow dtgrid's columns, so they can be addressed by the same
            ' names once they are added.
            grid.Columns.Item("Sel").Type = BoGridColumnType.gct_CheckBox

            grid.Columns.Item("RowsHeader").Width = 30

            grid.Columns.Item("Sel").Width = 30

            ' The loop starts at index 1, so only the column at index 0 keeps its editable state
            ' and every later column becomes read-only.
            For index As Integer = 1 To grid.Columns.Count - 1
                grid.Columns.Item(index).Editable = False
            Next

            grid.Columns.Item("Id").TitleObject.Sortable = True
            grid.Columns.Item("View").TitleObject.Sortable = True
            grid.Columns.Item("Customer Code").TitleObject.Sortable = True
            grid.Columns.Item("Signed Date").TitleObject.Sortable = True
            grid.Columns.Item("Expiration Date").TitleObject.Sortable = True
            grid.Columns.Item("File Name").TitleObject.Sortable = True
            grid.Columns.Item("Valid").TitleObject.Sortable = True
            grid.Columns.Item("Verified").TitleObject.Sortable = True

            grid.Columns.Item("Exempt Perc.").TitleObject.Sortable = True
            grid.Columns.Item("Status").TitleObject.Sortable = True
            grid.Columns.Item("Exposure Zone").TitleObject.Sortable = True
            grid.Columns.Item("State").TitleObject.Sortable = True
            grid.Columns.Item("Country").TitleObject.Sortable = True
            grid.Columns.Item("Exempt Reason").TitleObject.Sortable = True
            grid.Columns.Item("Validated Exempt Reason").TitleObject.Sortable = True
            grid.Columns.Item("Business Type").TitleObject.Sortable = True

            ' Makes View and Customer Code render as link columns; Event_MatrixLinkPressed
            ' switches View's link type around each press.
            TryCast(grid.Columns.Item("View"), EditTextColumn).LinkedObjectType = "2"
            TryCast(grid.Columns.Item("Customer Code"), EditTextColumn).LinkedObjectType = "2"
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            objForm.Freeze(False)
        End Try
    End Sub

    Private Shared Sub LoadFromEcmCertificates()
        Dim objForm As Form = Nothing

        Try
            Dim dt As DataTable
            Dim dtgrid As DataTable
            Dim fResult As FunctionResult

            ' Disabling the buttons first stops a second load from starting while this one runs.
            SetControlsStatus(False)

            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)

            objForm.Freeze(True)

            dt = objForm.DataSources.DataTables.Item("dt")
            dtgrid = objForm.DataSources.DataTables.Item("dtgrid")

            ' Rebuilding the grid drops rows from any earlier load, so a failed or empty result
            ' leaves an empty grid rather than stale data.
            FormatGridForCertificates()

            ' A blank business partner filter loads every certificate; otherwise only certificates
            ' for that trimmed CardCode are loaded.
            If dt.GetValue("bp", 0).ToString.Trim = "" Then
                fResult = Ecm.EcmClient.CertificatesGetAll("")
            Else
                fResult = Ecm.EcmClient.CertificatesForCustomerGet(dt.GetValue("bp", 0).ToString.Trim, "")
            End If

            If Not fResult.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting certificates: " & fResult.error, "error", "", False, False)
                Return
            End If

            ' The list is taken from the FunctionResult's returnObject; its length decides between
            ' the no-records message and the fill loop.
            Dim certificates As List(Of CertificateModel) = TryCast(fResult.returnObject, List(Of CertificateModel))

            'Add certificates to the grid
            If certificates.Count() < 1 Then
                ' With zero results the grid keeps its headers but has no rows.
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Return
            End If

            ' index follows the row just added, matching Rows.Add order because dtgrid starts
            ' empty; for example, the third certificate is written to row 2.
            Dim index As Integer = 0

            For Each certificate As CertificateModel In certificates
                dtgrid.Rows.Add(1)

                dtgrid.SetValue("Id", index, certificate.id.ToString)
                ' Fixed link text; pressing it previews the certificate whose Id is in the same
                ' row.
                dtgrid.SetValue("View", index, "View")

                If certificate.customers IsNot Nothing AndAlso certificate.customers.Count > 0 Then
                    ' Only the first linked customer's code is shown, even when a certificate
                    ' lists several.
                    dtgrid.SetValue("Customer Code", index, certificate.customers(0).customerCode)
                End If

                dtgrid.SetValue("Signed Date", index, certificate.signedDate)
                dtgrid.SetValue("Expiration Date", index, certificate.expirationDate)
                dtgrid.SetValue("File Name", index, certificate.filename.ToString)
                dtgrid.SetValue("Valid", index, certificate.valid.ToString)
                dtgrid.SetValue("Verified", index, certificate.verified.ToString)
                dtgrid.SetValue("Exempt Perc.", index, certificate.exemptPercentage.ToString)
                dtgrid.SetValue("Status", index, certificate.status.ToString)

                ' Optional fields are written only when present, so absent values leave the cell
                ' at its default.
                If certificate.businessNumberType IsNot Nothing Then
                    dtgrid.SetValue("Business Type", index, certificate.businessNumberType)
                End If

                If certificate.exposureZone IsNot Nothing Then
                    dtgrid.SetValue("Exposure Zone", index, certificate.exposureZone.name.ToString)

                    If certificate.exposureZone.region IsNot Nothing Then
                        dtgrid.SetValue("State", index, certificate.exposureZone.region.ToString)
                    End If

                    If certificate.exposureZone.country IsNot Nothing Then
                        dtgrid.SetValue("Country", index, certificate.exposureZone.country.ToString)
                    End If
                End If

                If certificate.exemptionReason IsNot Nothing Then
                    dtgrid.SetValue("Exempt Reason", index, certificate.exemptionReason.name)
                End If

                If certificate.validatedExemptionReason IsNot Nothing Then
                    dtgrid.SetValue("Validated Exempt Reason", index, certificate.validatedExemptionReason.name)
                End If

                index += 1
            Next

            AvataxCommonBiz.SetStatusBarMessage("Certificates loaded", "success", "", False, False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Finally runs after the early Returns too, so the form is always unfrozen and the
            ' buttons re-enabled, whatever the outcome.
            objForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the certificate file for the given id, saves it as a PDF and opens it; it is
    ''' called from the before-action pass of a View link press.
    ''' </summary>
    Private Shared Sub PreviewCertificate(certId As String)
        Dim objForm As Form = Nothing

        Try
            Dim fResult As FunctionResult

            SetControlsStatus(False)

            objForm = HandleSAPB1.SBO_Application.Forms.Item(formId)

            objForm.Freeze(True)

            ' certId comes from the Id column, which holds the certificate's id written as text,
            ' so it converts back to an Integer here.
            fResult = Ecm.EcmClient.DownloadCertificateImage(CInt(certId))

            If Not fResult.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting certificate file: " & fResult.error, "error", "", False, False)
                Return
            End If

            Dim image As FileResult = TryCast(fResult.returnObject, FileResult)
            ' A GUID string has no extension, so ChangeExtension simply appends ".pdf", e.g.
            ' "a1b2...e9" becomes "a1b2...e9.pdf". Because the name is relative, the file is saved
            ' in the process's current directory, and each preview gets a new name.
            Dim fileName As String = Path.ChangeExtension(Guid.NewGuid.ToString(), ".pdf")

            File.WriteAllBytes(fileName, image.Data)
            ' Starting a process from a file path opens the file with whatever program is
            ' associated with .pdf on this machine.
            Process.Start(fileName)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            objForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub
#End Region

End Class
