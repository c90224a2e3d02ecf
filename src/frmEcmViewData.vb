' SAP Business One add-in form that shows read-only lists fetched through Ecm.EcmClient: cover
' letters, exempt reasons or exposure zones. MenuEvent opens the form after a permission check and
' builds it from its XML definition the first time. The Load button reads the chosen list from
' column "data" of row 0 of data table "dt" and dispatches to one loader. Each loader disables the
' buttons, rebuilds the columns of the shared "dtgrid" table, fetches the records, writes one row
' per record, reports the outcome on the status bar, and re-enables the buttons. Option Compare
' Text makes the string Select Case in Event_ItemPressed ignore case.
Option Compare Text

Imports Valrabex.AvataxLogic
Imports Valrabex.Common
Imports Avalara.AvaTax.RestClient
Imports SAPbouiCOM

Public Class frmEcmViewData

    ''' <summary>
    ''' UID under which every method except Event_ItemPressed finds the form, so only one instance
    ''' of it is looked up at a time.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_ECM_VWDT"

    ''' <summary>
    ''' Acts only after the menu action has run. The first Try shows a form that is already open;
    ''' any failure there, including Forms.Item not finding the UID, falls into the outer Catch,
    ''' which creates the form.
    ''' </summary>
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If Not pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            Try
                ' Checked before either path, so a user without the permission can neither reopen
                ' nor create the form.
                If Not Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxCertCapture") Then
                    HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                    Exit Sub
                End If
                oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    ' After the form is built from its XML resource, it is looked up again. If it
                    ' still cannot be found, the method returns without a message.
                    LoadXmlObject("VALRABEX_EcmViewData")

                    Try
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' Adds row 0 to "dt" so that GetValue("data", 0) in Event_ItemPressed has a
                    ' row to read.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add(1)
                    Dim cmbdata As SAPbouiCOM.ComboBox = TryCast(oForm.Items.Item("cmbdata").Specific, SAPbouiCOM.ComboBox)
                    ' The first argument of each valid value is the string matched by the Case
                    ' labels in Event_ItemPressed. Renaming one here needs the same change there,
                    ' or Load will do nothing for that choice.
                    cmbdata.ValidValues.Add("Cover letters", "letters")
                    cmbdata.ValidValues.Add("Exempt reasons", "reasons")
                    cmbdata.ValidValues.Add("Exposure zones", "zones")
                    ' Index 0 selects "Cover letters", which matches the letter columns that
                    ' FormatGridForLetters sets up next.
                    cmbdata.SelectExclusive(0, BoSearchKey.psk_Index)

                    FormatGridForLetters()
                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only item-pressed events are handled. BubbleEvent is never changed, so SAP's own handling
    ''' always proceeds.
    ''' </summary>
    Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                    Exit Select
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            If pVal.ItemUID = "btnLoad" Then
                ' Runs only on the after-event, so the loaders start once the press has completed.
                If pVal.BeforeAction Then Exit Sub

                ' A value that matches none of the labels leaves the grid unchanged.
                Select Case oForm.DataSources.DataTables.Item("dt").GetValue("data", 0)
                    Case "Cover letters"
                        LoadFromEcmLetters()
                    Case "Exempt reasons"
                        LoadFromEcmExemptReasons()
                    Case "Exposure zones"
                        LoadFromEcmExposureZones()
                End Select
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables or disables btnLoad and item "2" together. Each loader calls it with False before
    ''' fetching and with True in its Finally, so a second Load cannot start while one is running.
    ''' </summary>
    Private Shared Sub SetControlsStatus(ByVal status As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            oForm.Items.Item("btnLoad").Enabled = status
            oForm.Items.Item("2").Enabled = status
            oForm.Freeze(False)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#Region "Cover letters"

    ''' <summary>
    ''' Clearing "dtgrid" drops its previous columns and rows. The grid columns are then addressed
    ''' by the names just added, so the Sortable and width settings depend on the grid already
    ''' showing the new columns. Every column, "RowsHeader" included, is then made read-only.
    ''' </summary>
    Private Shared Sub FormatGridForLetters()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()

            dt.Columns.Add("Id", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Title", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Subject", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Description", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Page Count", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Active", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Version", BoFieldsType.ft_AlphaNumeric, 254)

            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("Title").TitleObject.Sortable = True
            oGrid.Columns.Item("Subject").TitleObject.Sortable = True
            oGrid.Columns.Item("Description").TitleObject.Sortable = True
            oGrid.Columns.Item("Page Count").TitleObject.Sortable = True
            oGrid.Columns.Item("Active").TitleObject.Sortable = True
            oGrid.Columns.Item("Version").TitleObject.Sortable = True

            oGrid.Columns.Item("RowsHeader").Width = 30

            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Pairs with the Freeze(True) above on both the normal and the error path. This keeps
            ' freeze calls balanced when this method runs inside a loader's own freeze.
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' The grid is formatted before the fetch, so rows from a previously loaded list are gone even
    ''' when the fetch fails or returns nothing.
    ''' </summary>
    Private Shared Sub LoadFromEcmLetters()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim result As FunctionResult
        Dim rowCounter As Integer
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            FormatGridForLetters()

            result = Ecm.EcmClient.CoverLettersGetAll()
            ' TryCast yields Nothing if returnObject is not this list type. The Count test below
            ' is reached only when succeed is true.
            Dim records As List(Of CoverLetterModel) = TryCast(result.returnObject, List(Of CoverLetterModel))

            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage($"Error getting cover letters: {result.error}", "error", "", False, False)
            ElseIf records.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
            Else
                rowCounter = 0
                ' Rows.Add appends to the cleared table, so rowCounter is always the index of the
                ' row just added. For example, the third letter is written to row 2 after rows 0
                ' to 2 exist.
                For Each letter As CoverLetterModel In records
                    'Add new row
                    dt.Rows.Add(1)

                    'Assign values
                    dt.SetValue("Id", rowCounter, letter.id.ToString())
                    dt.SetValue("Title", rowCounter, letter.title.ToString())
                    dt.SetValue("Subject", rowCounter, letter.subject.ToString())
                    dt.SetValue("Description", rowCounter, letter.description.ToString())

                    dt.SetValue("Page Count", rowCounter, letter.pageCount.ToString())
                    dt.SetValue("Active", rowCounter, letter.active.ToString())
                    dt.SetValue("Version", rowCounter, letter.version.ToString())

                    rowCounter += 1
                Next

                ' Reached only after every record has been written; an exception in the loop skips
                ' this message and goes to the logger.
                AvataxCommonBiz.SetStatusBarMessage("Ecm cover letters loaded", "success", "", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' The Finally unfreezes the form and re-enables the buttons whether the load
            ' succeeded, failed or threw.
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

#End Region

#Region "Exempt reasons"

    ''' <summary>
    ''' Two columns only. Unlike the letters layout, no column is marked sortable here.
    ''' </summary>
    Private Shared Sub FormatGridForExemptReasons()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()

            dt.Columns.Add("Id", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", BoFieldsType.ft_AlphaNumeric, 254)

            oGrid.Columns.Item("RowsHeader").Width = 30

            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as LoadFromEcmLetters, using the two-column layout and ExemptReasonsGetAll.
    ''' </summary>
    Private Shared Sub LoadFromEcmExemptReasons()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim result As FunctionResult
        Dim rowCounter As Integer
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            FormatGridForExemptReasons()

            result = Ecm.EcmClient.ExemptReasonsGetAll()
            Dim records As List(Of ExemptionReasonModel) = TryCast(result.returnObject, List(Of ExemptionReasonModel))

            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage($"Error getting exempt reasons: {result.error}", "error", "", False, False)
            ElseIf records.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
            Else
                rowCounter = 0
                ' Each reason fills the Id and Name columns of the row just appended at index
                ' rowCounter.
                For Each reason As ExemptionReasonModel In records
                    'Add new row
                    dt.Rows.Add(1)

                    'Assign values
                    dt.SetValue("Id", rowCounter, reason.id.ToString())
                    dt.SetValue("Name", rowCounter, reason.name.ToString())

                    rowCounter += 1
                Next

                AvataxCommonBiz.SetStatusBarMessage("ECM exempt reasons loaded", "success", "", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

#End Region

#Region "Exposure zones"

    ''' <summary>
    ''' Five columns. The "State" column is later filled from each zone's region value. As in the
    ''' other layouts, all columns are read-only.
    ''' </summary>
    Private Shared Sub FormatGridForExposureZones()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim oGrid As SAPbouiCOM.Grid = TryCast(oForm.Items.Item("grid").Specific, SAPbouiCOM.Grid)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()

            dt.Columns.Add("Id", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Description", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("State", BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Country", BoFieldsType.ft_AlphaNumeric, 254)

            oGrid.Columns.Item("RowsHeader").Width = 30

            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as the other loaders, using ExposureZonesGetAll and the five-column layout.
    ''' </summary>
    Private Shared Sub LoadFromEcmExposureZones()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim result As FunctionResult
        Dim rowCounter As Integer
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)

            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            FormatGridForExposureZones()

            result = Ecm.EcmClient.ExposureZonesGetAll()
            Dim records As List(Of ExposureZoneModel) = TryCast(result.returnObject, List(Of ExposureZoneModel))

            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage($"Error getting exposure zones: {result.error}", "error", "", False, False)
            ElseIf records.Count < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
            Else
                rowCounter = 0
                For Each zone As ExposureZoneModel In records
                    'Add new row
                    dt.Rows.Add(1)

                    'Assign values
                    dt.SetValue("Id", rowCounter, zone.id.ToString())
                    dt.SetValue("Name", rowCounter, zone.name.ToString())
                    dt.SetValue("Description", rowCounter, zone.description.ToString())
                    ' Only region and country are checked for Nothing. When either is absent, that
                    ' cell is not set for the row.
                    If zone.region IsNot Nothing Then dt.SetValue("State", rowCounter, zone.region.ToString())
                    If zone.country IsNot Nothing Then dt.SetValue("Country", rowCounter, zone.country.ToString())

                    rowCounter += 1
                Next

                AvataxCommonBiz.SetStatusBarMessage("ECM exposure zones loaded", "success", "", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

#End Region

End Class
