' Lets the user pick one of three CertCapture reference lists (cover letters, exempt reasons or
' exposure zones) and shows it read-only in a single grid. MenuEvent shows the form, or builds it
' once from XML, fills the combo and lays the grid out for letters. Main_Events passes item
' presses to Event_ItemPressed. After btnLoad is pressed, that method reads the combo choice from
' table "dt" and calls the matching Load routine. Each Load routine disables the buttons, rebuilds
' the "dtgrid" columns through its Format routine, waits on the client call, copies each record of
' the JSON "data" array into a row, and restores the form in Finally.
Option Compare Text
Imports Valrabex
Imports Valrabex.Common
Imports Valrabex.AvataxLogic
Imports Valrabex.AvataxLogic.CertCapture
Imports Newtonsoft.Json.Linq
Public Class frmCertCaptureViewData
    ''' <summary>
    ''' Every method finds the form through this UID, including the lookup right after the XML is
    ''' loaded, so the form in that XML resource must carry it.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_CC_VWDT"
    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            ' Forms.Item throws when no form has this UID, so the Catch branch is the path that
            ' creates the form on first use.
            Try
                oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    GlobalFunctions.LoadXmlObject("VALRABEX_AvataxCertCaptViewData")
                    Try
                        ' If the form still cannot be found after loading, the menu action ends
                        ' silently.
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' Event_ItemPressed reads the choice from column "data" at row 0 of this
                    ' table, so that row has to exist before the user can press Load.
                    oForm.DataSources.DataTables.Item("dt").Rows.Add(1)
                    Dim combo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbdata").Specific
                    ' The first argument is the value that Event_ItemPressed compares against, so
                    ' these strings and those comparisons must change together.
                    combo.ValidValues.Add("Cover letters", "letters")
                    combo.ValidValues.Add("Exempt reasons", "reasons")
                    combo.ValidValues.Add("Exposure zones", "zones")
                    ' Index 0 selects "Cover letters", which matches the letter layout set up on
                    ' the next line. The grid has columns but no rows until Load is pressed.
                    combo.SelectExclusive(0, SAPbouiCOM.BoSearchKey.psk_Index)
                    FormatGridForLetters()

                    oForm.Visible = True
                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only item-pressed events are handled; every other event type passes through. Exceptions are
    ''' logged here so they do not reach the caller, and BubbleEvent is never changed.
    ''' </summary>
    Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Only the after-action phase of btnLoad does any work. The before-action branch is empty, so
    ''' the press is never cancelled, and an unmatched combo value loads nothing.
    ''' </summary>
    Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
            If pVal.ItemUID = "btnLoad" Then
                If pVal.BeforeAction = True Then

                Else
                    ' With Option Compare Text in force, the comparisons below ignore case, so
                    ' "cover letters" would also match.
                    Dim selectedItem As Object = oForm.DataSources.DataTables.Item("dt").GetValue("data", 0)
                    If selectedItem = "Cover letters" Then
                        LoadFromCertCaptureLetters()
                    ElseIf selectedItem = "Exempt reasons" Then
                        LoadFromCertCaptureExemptReasons()
                    ElseIf selectedItem = "Exposure zones" Then
                        LoadFromCertCaptureExposureZones()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Disabling btnLoad and item "2" while a load runs stops another press from starting a second
    ''' load on the same grid. Freeze stops the form from redrawing between the two changes.
    ''' </summary>
    Private Shared Sub SetControlsStatus(status As Boolean)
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

    ''' <summary>
    ''' Clear empties "dtgrid" so the seven letter columns can be added again. After this call the
    ''' grid has this layout and no rows, and the Load routine fills those rows starting at index 0.
    ''' </summary>
    Private Shared Sub FormatGridForLetters()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("grid").Specific
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()
            dt.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Title", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Subject", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Page Count", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Active", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Version", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

            ' Grid columns are looked up by the data table column names, so each name here must
            ' match one added above.
            oGrid.Columns.Item("Id").TitleObject.Sortable = True
            oGrid.Columns.Item("Title").TitleObject.Sortable = True
            oGrid.Columns.Item("Subject").TitleObject.Sortable = True
            oGrid.Columns.Item("Description").TitleObject.Sortable = True
            oGrid.Columns.Item("Page Count").TitleObject.Sortable = True
            oGrid.Columns.Item("Active").TitleObject.Sortable = True
            oGrid.Columns.Item("Version").TitleObject.Sortable = True

            ' RowsHeader is included in the loop below, so every grid column, the row header too,
            ' ends up read-only.
            oGrid.Columns.Item("RowsHeader").Width = 30
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' The form is unfrozen in Finally, so an error while setting up columns does not leave
            ' it frozen.
            oForm.Freeze(False)
        End Try
    End Sub

    Private Shared Sub LoadFromCertCaptureLetters()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            ' The buttons are disabled before the blocking call below and are re-enabled in
            ' Finally, whether the load succeeds or fails.
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            ' The layout is rebuilt after the table reference is taken. Because the reference
            ' points at the same "dtgrid" table, it still addresses the cleared table, whose rows
            ' start at 0.
            FormatGridForLetters()

            ' .Result blocks the UI thread until the request finishes. An exception raised inside
            ' the task surfaces here and is logged by the Catch below.
            Dim result As FunctionResult = CertCaptureClient.CoverLettersGetAll().Result
            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting cover letters: " & result.error, "error", "", False, False)
            Else
                Dim responseJson As JObject = result.returnObject
                ' The response must hold a "data" array. If the key is absent, letters is Nothing,
                ' the Count call throws, and the Catch logs the error.
                Dim letters As JArray = responseJson("data")
                If letters.Count() < 1 Then
                    AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Else
                    Dim i As Integer = 0
                    ' Each element must be a JSON object, and i is the row index. For three
                    ' letters, three rows are added and rows 0, 1 and 2 are filled in order.
                    For Each lt As JObject In letters
                        dt.Rows.Add(1)
                        ' A missing property makes the indexer return Nothing, so ToString throws
                        ' and the rows filled so far stay in the grid. A JSON true in "active" is
                        ' written as "True".
                        dt.SetValue("Id", i, lt("id").ToString())
                        dt.SetValue("Title", i, lt("title").ToString())
                        dt.SetValue("Subject", i, lt("subject").ToString())
                        dt.SetValue("Description", i, lt("description").ToString())
                        dt.SetValue("Page Count", i, lt("page_count").ToString())
                        dt.SetValue("Active", i, lt("active").ToString())
                        dt.SetValue("Version", i, lt("version").ToString())
                        i += 1
                    Next
                    AvataxCommonBiz.SetStatusBarMessage("CertCapture cover letters loaded", "success", "", False, False)
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Finally releases the freeze taken above and re-enables the buttons.
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' The layout differs from the letter layout: seven different columns and no sortable titles.
    ''' It still clears the table and makes every column read-only.
    ''' </summary>
    Private Shared Sub FormatGridForExemptReasons()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("grid").Specific
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()
            dt.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Denotes Exposure", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Denotes Exemption", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Enabled", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("In Use", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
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
    ''' Follows the same sequence as LoadFromCertCaptureLetters, using the exempt-reason columns and
    ''' JSON keys.
    ''' </summary>
    Private Shared Sub LoadFromCertCaptureExemptReasons()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            FormatGridForExemptReasons()

            ' The call blocks the UI thread until the request completes, and the Catch below logs
            ' any failure.
            Dim result As FunctionResult = CertCaptureClient.ExemptReasonsGetAll().Result
            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting exempt reasons: " & result.error, "error", "", False, False)
            Else
                Dim responseJson As JObject = result.returnObject
                ' Exempt reasons are also read from the response's "data" array. If the key is
                ' missing, the count check throws and the Catch logs it.
                Dim exemptReasons As JArray = responseJson("data")
                If exemptReasons.Count() < 1 Then
                    AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Else
                    Dim i As Integer = 0
                    ' Boolean flags such as denotes_exposure are shown as the text of the JSON
                    ' value, for example "False".
                    For Each er As JObject In exemptReasons
                        dt.Rows.Add(1)
                        dt.SetValue("Id", i, er("id").ToString())
                        dt.SetValue("Name", i, er("name").ToString())
                        dt.SetValue("Description", i, er("description").ToString())
                        dt.SetValue("Denotes Exposure", i, er("denotes_exposure").ToString())
                        dt.SetValue("Denotes Exemption", i, er("denotes_exemption").ToString())
                        dt.SetValue("Enabled", i, er("enabled").ToString())
                        dt.SetValue("In Use", i, er("in_use").ToString())
                        i += 1
                    Next
                    AvataxCommonBiz.SetStatusBarMessage("CertCapture exempt reasons loaded", "success", "", False, False)
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the table and builds five columns; State and Country hold the names taken from nested
    ''' objects.
    ''' </summary>
    Private Shared Sub FormatGridForExposureZones()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("grid").Specific
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            dt.Clear()
            dt.Columns.Add("Id", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("State", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            dt.Columns.Add("Country", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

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
    ''' Follows the same sequence as the other Load routines, except that state and country are
    ''' nested objects and may be empty.
    ''' </summary>
    Private Shared Sub LoadFromCertCaptureExposureZones()
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            SetControlsStatus(False)
            oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
            oForm.Freeze(True)
            Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgrid")
            FormatGridForExposureZones()

            ' The call blocks the UI thread until the request finishes, and the Catch below logs
            ' any failure.
            Dim result As FunctionResult = CertCaptureClient.ExposureZonesGetAll().Result
            If Not result.succeed Then
                AvataxCommonBiz.SetStatusBarMessage("Error getting exposure zones: " & result.error, "error", "", False, False)
            Else
                Dim responseJson As JObject = result.returnObject
                Dim exposureZones As JArray = responseJson("data")
                If exposureZones.Count() < 1 Then
                    AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
                Else
                    Dim i As Integer = 0
                    For Each ez As JObject In exposureZones
                        dt.Rows.Add(1)
                        dt.SetValue("Id", i, ez("id").ToString())
                        dt.SetValue("Name", i, ez("name").ToString())
                        dt.SetValue("Description", i, ez("description").ToString())
                        ' A JSON null turns into an empty string, so the nested name is read only
                        ' when a state object is present; otherwise the cell stays blank. For
                        ' example, "state": null leaves State empty, while "state": {"name":
                        ' "Ohio"} writes "Ohio".
                        If ez("state").ToString().Trim() <> "" Then
                            dt.SetValue("State", i, ez("state")("name").ToString())
                        End If
                        ' Country follows the same rule: a null value leaves the cell blank
                        ' instead of failing on ("name").
                        If ez("country").ToString().Trim() <> "" Then
                            dt.SetValue("Country", i, ez("country")("name").ToString())
                        End If
                        ' The row index advances even when State or Country was skipped, so each
                        ' zone keeps its own row.
                        i += 1
                    Next
                    AvataxCommonBiz.SetStatusBarMessage("CertCapture exposure zones loaded", "success", "", False, False)
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
            SetControlsStatus(True)
        End Try
    End Sub
End Class
