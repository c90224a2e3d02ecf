' Drives a form that posts a new CertCapture certificate request for one business partner.
' OpenForm loads the form once and seeds a single-row data table "dt". Every later step reads and
' writes row 0 of that table, keeping a display column (bp, letter, zone, reason) beside a JSON
' column (reqbp, reqletter, reqzones, reqreasons) that is sent unchanged. Main_Events routes item
' presses, combo selections and choose-from-list results; the link buttons fetch lists through the
' CertCapture client and open frmCfl, whose callbacks fill the table. PostRequest validates, asks
' for confirmation, calls the client method that fits the request type and clears the entries on
' success.
Option Compare Text

Imports Valrabex.AvataxLogic
Imports Valrabex.Common
Imports Newtonsoft.Json.Linq
Imports SAPbouiCOM

Public Class frmCertCaptureNewRequest
	''' <summary>
	''' Every method finds the form through this id, so all of them work on the same single form
	''' instance.
	''' </summary>
	Private Shared formId As String = "VALRABEX_ATX_CC_NREQ"

	''' <summary>
	''' Uses the exception from Forms.Item as the "not loaded yet" signal; an already open form is
	''' only made visible again, so its entries and combo values are not added twice.
	''' </summary>
	Public Shared Sub OpenForm()
		Try
			' -----------------------------------------------------------------------------
			' Try to open the form. If it doesn't yet exist in memory will throw an exception
			' and load the form so that is available in memory.
			' After that shows the form
			' -----------------------------------------------------------------------------
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
			objForm.Visible = True
		Catch exc As System.Exception
			Try
				' After loading the XML the form is looked up again; if it still cannot be found,
				' the sub returns without showing anything or logging.
				GlobalFunctions.LoadXmlObject("VALRABEX_AvataxCertCaptNewReq")

				Dim objForm As SAPbouiCOM.Form
				Try
					objForm = SBO_Application.Forms.Item(formId)
				Catch ex As Exception
					Exit Sub
				End Try

				' Fill the combo boxes
				Dim objDataTable As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")
				' Adds the one row that all GetValue and SetValue calls in this class address as
				' row 0; without it those calls have no row to work on.
				objDataTable.Rows.Add(1)

				Dim cmbType As SAPbouiCOM.ComboBox = CType(objForm.Items.Item("cmbtype").Specific, SAPbouiCOM.ComboBox)
				cmbType.ValidValues.Add("letterOnly", "Cover letter only")
				cmbType.ValidValues.Add("letterwcustom", "Cover letter with custom email")
				cmbType.ValidValues.Add("expexc", "Exposure zone and exempt reason")
				' Preselects the first request type; SetOptionSelected below then shows or hides
				' fields according to the value held in the "type" column.
				cmbType.SelectExclusive(0, BoSearchKey.psk_Index)

				Dim cmbDtype As SAPbouiCOM.ComboBox = CType(objForm.Items.Item("cmbdtype").Specific, SAPbouiCOM.ComboBox)
				' Delivery methods are added as value keys with empty descriptions; PostRequest
				' forwards the "dtype" column to every request call.
				cmbDtype.ValidValues.Add("Email", "")
				cmbDtype.ValidValues.Add("Fax", "")
				cmbDtype.ValidValues.Add("Download", "")
				cmbDtype.SelectExclusive(0, BoSearchKey.psk_Index)

				SetOptionSelected()
				objForm.Visible = True

			Catch ex As System.Exception
				Logger.Ex(ex, "", True)
			End Try
		End Try
	End Sub

	''' <summary>
	''' Only item press, combo select and choose-from-list events are handled; BubbleEvent is never
	''' changed, so the default behaviour always continues.
	''' </summary>
	Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
		Try
			Select Case pVal.EventType
				Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
					Event_ItemPressed(FormUID, pVal, BubbleEvent)

				Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
					Event_ComboSelect(FormUID, pVal, BubbleEvent)

				Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
					Event_ChooseFromList(FormUID, pVal, BubbleEvent)

			End Select
		Catch ex As Exception
			Logger.Ex(ex, "", True)
		End Try
	End Sub

	Private Shared Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
		Try
			' Acts only on the after-action event, once the selection has been made.
			If pVal.BeforeAction Then
			Else
				Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)

				Dim oCflEvento As SAPbouiCOM.IChooseFromListEvent = CType(pVal, SAPbouiCOM.IChooseFromListEvent)
				Dim oCfl As SAPbouiCOM.ChooseFromList = objForm.ChooseFromLists.Item(oCflEvento.ChooseFromListUID)
				Dim oDT As SAPbouiCOM.DataTable = oCflEvento.SelectedObjects

				If oDT Is Nothing Then Exit Sub

				Select Case oCflEvento.ChooseFromListUID
					Case "cflbp"
						' Only the first selected row is used: "bp" shows the card code, while
						' "reqbp" holds the request JSON, e.g. card code C001 gives
						' {"customer_number": "C001"}.
						objForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, oDT.GetValue("CardCode", 0))
						Dim reqobj As New JObject
						reqobj.Add("customer_number", oDT.GetValue("CardCode", 0).ToString)
						objForm.DataSources.DataTables.Item("dt").SetValue("reqbp", 0, reqobj.ToString)
				End Select

			End If
		Catch ex As Exception
			Logger.Ex(ex, "", True)
		End Try
	End Sub

	''' <summary>
	''' Every handler here runs on the after-action pass, so a press is acted on once.
	''' </summary>
	Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

		Try
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)

			Select Case pVal.ItemUID
				Case "lnksellett"
					If pVal.BeforeAction Then
					Else
						OpenCflCoverLetters()
					End If
				Case "lnkselreas"
					If pVal.BeforeAction Then
					Else
						OpenCflExemptReasons()
					End If
				Case "lnkselzone"
					If pVal.BeforeAction Then
					Else
						OpenCflExposureZones()
					End If
				Case "btnpost"
					If pVal.BeforeAction Then
					Else
						PostRequest()
					End If
			End Select
		Catch ex As Exception
			Logger.Ex(ex, "", True)

		End Try
	End Sub

	Private Shared Sub Event_ComboSelect(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
		Try
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)

			Select Case pVal.ItemUID
				' Option Compare Text makes this case match the item created as "cmbtype" in
				' OpenForm.
				Case "cmbType"
					If pVal.BeforeAction Then
					Else
						SetOptionSelected()
					End If

			End Select
		Catch ex As Exception
			Logger.Ex(ex, "", True)

		End Try
	End Sub

	''' <summary>
	''' Shows only the fields that the chosen request type needs; the form is frozen while the items
	''' change so it redraws once.
	''' </summary>
	Private Shared Sub SetOptionSelected()
		Dim objForm As SAPbouiCOM.Form = Nothing
		Try
			objForm = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			Dim comboOptionValue As String = objForm.DataSources.DataTables.Item("dt").GetValue("type", 0).ToString
			' A "type" value other than the three known keys leaves visibility unchanged.
			If comboOptionValue = "letterOnly" Then
				objForm.Items.Item("lblemail").Visible = False
				objForm.Items.Item("txtemail").Visible = False
				objForm.Items.Item("lblzone").Visible = False
				objForm.Items.Item("txtzone").Visible = False
				objForm.Items.Item("lnkselzone").Visible = False
				objForm.Items.Item("lblreas").Visible = False
				objForm.Items.Item("txtreas").Visible = False
				objForm.Items.Item("lnkselreas").Visible = False
			ElseIf comboOptionValue = "letterwcustom" Then
				objForm.Items.Item("lblemail").Visible = True
				objForm.Items.Item("txtemail").Visible = True
				objForm.Items.Item("lblzone").Visible = False
				objForm.Items.Item("txtzone").Visible = False
				objForm.Items.Item("lnkselzone").Visible = False
				objForm.Items.Item("lblreas").Visible = False
				objForm.Items.Item("txtreas").Visible = False
				objForm.Items.Item("lnkselreas").Visible = False
			ElseIf comboOptionValue = "expexc" Then
				objForm.Items.Item("lblemail").Visible = False
				objForm.Items.Item("txtemail").Visible = False
				objForm.Items.Item("lblzone").Visible = True
				objForm.Items.Item("txtzone").Visible = True
				objForm.Items.Item("lnkselzone").Visible = True
				objForm.Items.Item("lblreas").Visible = True
				objForm.Items.Item("txtreas").Visible = True
				objForm.Items.Item("lnkselreas").Visible = True
			End If

			objForm.Freeze(False)
		Catch ex As Exception
			Logger.Ex(ex, "", True)
		End Try
	End Sub

	''' <summary>
	''' Disabling the post button and item "2" while a remote list is being fetched stops a post
	''' from starting during the fetch.
	''' </summary>
	Private Shared Sub SetControlsStatus(ByVal status As Boolean)
		Try
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			objForm.Items.Item("btnpost").Enabled = status
			objForm.Items.Item("2").Enabled = status

			objForm.Freeze(False)

		Catch ex As Exception
			Logger.Ex(ex, "", True)

		End Try
	End Sub

	''' <summary>
	''' Fetches all cover letters, maps each record's id, title and description into CflData, and
	''' opens frmCfl in single-selection mode with SetCflCoverLetters as the callback.
	''' </summary>
	Private Shared Sub OpenCflCoverLetters()
		Dim objForm As SAPbouiCOM.Form = Nothing
		Dim cfls As List(Of CflData) = New List(Of CflData)
		Try

			SetControlsStatus(False)
			objForm = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			' .Result blocks until the asynchronous client call completes, so the UI waits for the
			' response.
			Dim result As FunctionResult = CertCapture.CertCaptureClient.CoverLettersGetAll().Result
			If Not result.succeed Then
				AvataxCommonBiz.SetStatusBarMessage("Error getting cover letters:  " & result.error, "error", "", False, False)
				Exit Sub
			End If

			' The response is expected to be a JSON object whose "data" member is an array of
			' records.
			Dim records As JArray = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
			If records.Count < 1 Then
				AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
				Exit Sub
			End If

			For Each tkn As JObject In records

				Dim cfl = New CflData
				cfl.Id = tkn("id").ToString
				cfl.Name = tkn("title").ToString
				cfl.Desc = tkn("description").ToString
				cfls.Add(cfl)

			Next tkn

			' The chosen entries reach this form later through the callback passed here, not
			' through a return value.
			frmCfl.Load("Select cover letter", frmCfl.SelectionMode.Single, cfls, New CflData.SetCflResult(AddressOf SetCflCoverLetters))

		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		Finally
			' Runs on the early Exit Sub paths too, so the form is unfrozen and the controls are
			' enabled again after an error or an empty list.
			objForm.Freeze(False)
			SetControlsStatus(True)
		End Try
	End Sub

	''' <summary>
	''' Callback from frmCfl: stores the first entry's name for display and {"id": ...} in
	''' "reqletter"; an empty list leaves the previous choice in place.
	''' </summary>
	Public Shared Sub SetCflCoverLetters(ByVal cflData As List(Of CflData))

		Dim objForm As SAPbouiCOM.Form = Nothing

		Try
			objForm = SBO_Application.Forms.Item(formId)

			Dim objDataTable As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")

			If cflData.Count > 0 Then
				objDataTable.SetValue("letter", 0, cflData(0).Name)

				Dim reqobj As New JObject
				reqobj.Add("id", cflData(0).Id)
				objForm.DataSources.DataTables.Item("dt").SetValue("reqletter", 0, reqobj.ToString)
			End If
		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		End Try

	End Sub

	''' <summary>
	''' Same flow as OpenCflCoverLetters, but the list allows multiple selection and each record's
	''' "name" field is used as the entry name.
	''' </summary>
	Private Shared Sub OpenCflExposureZones()
		Dim objForm As SAPbouiCOM.Form = Nothing
		Dim cfls As List(Of CflData) = New List(Of CflData)
		Try

			SetControlsStatus(False)
			objForm = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			Dim result As FunctionResult = CertCapture.CertCaptureClient.ExposureZonesGetAll().Result
			If Not result.succeed Then
				AvataxCommonBiz.SetStatusBarMessage("Error getting exposure zones:  " & result.error, "error", "", False, False)
				Exit Sub
			End If

			Dim records As JArray = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
			If records.Count < 1 Then
				AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
				Exit Sub
			End If

			For Each tkn As JObject In records

				Dim cfl = New CflData
				cfl.Id = tkn("id").ToString
				cfl.Name = tkn("name").ToString
				cfl.Desc = tkn("description").ToString
				cfls.Add(cfl)

			Next tkn

			frmCfl.Load("Select exposure zones", frmCfl.SelectionMode.Multiple, cfls, New CflData.SetCflResult(AddressOf SetCflExposureZones))

		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		Finally
			objForm.Freeze(False)
			SetControlsStatus(True)
		End Try
	End Sub

	''' <summary>
	''' Callback from frmCfl for exposure zones; unlike the cover-letter callback, it replaces the
	''' previous choice even when the list is empty.
	''' </summary>
	Public Shared Sub SetCflExposureZones(ByVal cflData As List(Of CflData))

		Dim objForm As SAPbouiCOM.Form = Nothing

		Try
			objForm = SBO_Application.Forms.Item(formId)

			Dim objDataTable As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")

			Dim Names As String = ""
			Dim objIds As New JArray

			' Each selected entry becomes {"id": ...} in a JSON array stored in "reqzones" ("" when
			' nothing is selected, so the post check asks for zones), while the names are shown comma-separated.
			For Each entry As CflData In cflData
				Names = Names & entry.Name & ", "

				Dim reqobj As New JObject
				reqobj.Add("id", entry.Id)
				objIds.Add(reqobj)
			Next

			If cflData.Count > 0 Then
				' Drops the trailing ", " left by the loop, e.g. zones A and B give "A, B, " and
				' become "A, B".
				Names = Names.Substring(0, Names.Length - 2)
			End If

			objDataTable.SetValue("zone", 0, Names)
			objDataTable.SetValue("reqzones", 0, If(objIds.Count > 0, objIds.ToString, ""))
		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		End Try

	End Sub

	''' <summary>
	''' Same flow as OpenCflExposureZones, but the entries come from the exempt reasons list and the
	''' result goes to SetCflExemptReasons.
	''' </summary>
	Private Shared Sub OpenCflExemptReasons()
		Dim objForm As SAPbouiCOM.Form = Nothing
		Dim cfls As List(Of CflData) = New List(Of CflData)
		Try

			SetControlsStatus(False)
			objForm = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			Dim result As FunctionResult = CertCapture.CertCaptureClient.ExemptReasonsGetAll().Result
			If Not result.succeed Then
				AvataxCommonBiz.SetStatusBarMessage("Error getting exempt reasons:  " & result.error, "error", "", False, False)
				Exit Sub
			End If

			Dim records As JArray = TryCast(TryCast(result.returnObject, JObject)("data"), JArray)
			If records.Count < 1 Then
				AvataxCommonBiz.SetStatusBarMessage("No records found", "warning", "", False, False)
				Exit Sub
			End If

			For Each tkn As JObject In records

				Dim cfl = New CflData
				cfl.Id = tkn("id").ToString
				cfl.Name = tkn("name").ToString
				cfl.Desc = tkn("description").ToString
				cfls.Add(cfl)

			Next tkn

			frmCfl.Load("Select exempt reasons", frmCfl.SelectionMode.Multiple, cfls, New CflData.SetCflResult(AddressOf SetCflExemptReasons))

		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		Finally
			objForm.Freeze(False)
			SetControlsStatus(True)
		End Try
	End Sub

	''' <summary>
	''' Mirrors SetCflExposureZones: names go comma-separated into "reason" and an array of {"id":
	''' ...} into "reqreasons", which is set to "" when nothing is selected.
	''' </summary>
	Public Shared Sub SetCflExemptReasons(ByVal cflData As List(Of CflData))

		Dim objForm As SAPbouiCOM.Form = Nothing

		Try
			objForm = SBO_Application.Forms.Item(formId)

			Dim objDataTable As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")

			Dim Names As String = ""
			Dim objIds As New JArray

			For Each entry As CflData In cflData
				Names = Names & entry.Name & ", "

				Dim reqobj As New JObject
				reqobj.Add("id", entry.Id)
				objIds.Add(reqobj)
			Next

			If cflData.Count > 0 Then
				Names = Names.Substring(0, Names.Length - 2)
			End If

			objDataTable.SetValue("reason", 0, Names)
			objDataTable.SetValue("reqreasons", 0, If(objIds.Count > 0, objIds.ToString, ""))
		Catch ex As System.Exception
			Logger.Ex(ex, "", True)
		End Try

	End Sub

	''' <summary>
	''' Runs the checks first and then the confirmation, so the user is asked only when the request
	''' is complete. Each request type sends a different set of JSON columns: letterOnly sends bp,
	''' letter and delivery type; letterwcustom adds the email; expexc adds zones and reasons.
	''' </summary>
	Private Shared Sub PostRequest()

		Dim objForm As SAPbouiCOM.Form = Nothing

		Try
			objForm = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			Dim objDT As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")

			If Not ValidateBeforePostRequest() Then Exit Sub

			' MessageBox returns the number of the button pressed, so 1 means "Yes"; any other
			' answer leaves the form untouched.
			If SBO_Application.MessageBox("Confirm to post this request to CertCapture", 4, "Yes", "No", "") <> 1 Then Exit Sub

			Dim result As FunctionResult
			Dim requestType As String = objDT.GetValue("type", 0).ToString
			If requestType = "letterOnly" Then
				result = CertCapture.CertCaptureClient.RequestCoverLetterOnly(
												objDT.GetValue("reqbp", 0).ToString,
												objDT.GetValue("reqletter", 0).ToString,
												objDT.GetValue("dtype", 0).ToString).Result
				' On failure the entries are kept, so the user can post again without re-entering
				' them.
				If Not result.succeed Then
					AvataxCommonBiz.SetStatusBarMessage("Error posting request:  " & result.error, "error", "", False, False)
					Exit Sub
				End If
				' Clearing happens only after a successful post; a "type" value outside the three
				' known keys posts nothing and shows no message.
				ClearData()
				AvataxCommonBiz.SetStatusBarMessage("Request successfully posted", "success", "", False, False)
			ElseIf requestType = "letterwcustom" Then
				result = CertCapture.CertCaptureClient.RequestCoverLetterCustomEmail(
												objDT.GetValue("reqbp", 0).ToString,
												objDT.GetValue("email", 0).ToString,
												objDT.GetValue("reqletter", 0).ToString,
												objDT.GetValue("dtype", 0).ToString).Result
				If Not result.succeed Then
					AvataxCommonBiz.SetStatusBarMessage("Error posting request:  " & result.error, "error", "", False, False)
					Exit Sub
				End If
				ClearData()
				AvataxCommonBiz.SetStatusBarMessage("Request successfully posted", "success", "", False, False)
			ElseIf requestType = "expexc" Then
				result = CertCapture.CertCaptureClient.RequestExpZoneExemptReasons(
												objDT.GetValue("reqbp", 0).ToString,
												 objDT.GetValue("reqletter", 0).ToString,
												 objDT.GetValue("dtype", 0).ToString,
												 objDT.GetValue("reqzones", 0).ToString,
												 objDT.GetValue("reqreasons", 0).ToString).Result
				If Not result.succeed Then
					AvataxCommonBiz.SetStatusBarMessage("Error posting request:  " & result.error, "error", "", False, False)
					Exit Sub
				End If
				ClearData()
				AvataxCommonBiz.SetStatusBarMessage("Request successfully posted", "success", "", False, False)
			End If

		Catch ex As Exception
			Logger.Ex(ex, "", True)
		Finally
			objForm.Freeze(False)
		End Try

	End Sub

	''' <summary>
	''' Checks in a fixed order (business partner, cover letter, then the fields the type needs) and
	''' reports only the first gap. letterOnly needs nothing beyond the first two checks, and any
	''' exception counts as a failed check.
	''' </summary>
	Private Shared Function ValidateBeforePostRequest() As Boolean
		Try
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
			Dim objDT As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")

			If objDT.GetValue("reqbp", 0).ToString = "" Then
				AvataxCommonBiz.SetStatusBarMessage("Select a business partner", "error", "", False, False)
				Return False
			End If

			If objDT.GetValue("reqletter", 0).ToString = "" Then
				AvataxCommonBiz.SetStatusBarMessage("Select a cover letter", "error", "", False, False)
				Return False
			End If

			Dim requestType As String = objDT.GetValue("type", 0).ToString
			If requestType = "letterOnly" Then
			ElseIf requestType = "letterwcustom" Then
				If objDT.GetValue("email", 0).ToString = "" Then
					AvataxCommonBiz.SetStatusBarMessage("Complete a custom email", "error", "", False, False)
					Return False
				End If
			ElseIf requestType = "expexc" Then
				If objDT.GetValue("reqzones", 0).ToString = "" Then
					AvataxCommonBiz.SetStatusBarMessage("Select exposure zones", "error", "", False, False)
					Return False
				End If
				If objDT.GetValue("reqreasons", 0).ToString = "" Then
					AvataxCommonBiz.SetStatusBarMessage("Select exempt reasons", "error", "", False, False)
					Return False
				End If
			End If

			Return True

		Catch ex As Exception
			Logger.Ex(ex, "", True)
			Return False
		End Try

	End Function

	''' <summary>
	''' Resets both the display and the JSON columns, leaving "type" and "dtype" as they are, so the
	''' chosen request type and delivery method carry over to the next request.
	''' </summary>
	Private Shared Sub ClearData()
		Try
			Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(formId)
			objForm.Freeze(True)

			Dim objDataTable As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")
			objDataTable.SetValue("bp", 0, "")
			objDataTable.SetValue("letter", 0, "")
			objDataTable.SetValue("email", 0, "")
			objDataTable.SetValue("zone", 0, "")
			objDataTable.SetValue("reason", 0, "")

			objDataTable.SetValue("reqreasons", 0, "")
			objDataTable.SetValue("reqzones", 0, "")
			objDataTable.SetValue("reqletter", 0, "")
			objDataTable.SetValue("reqbp", 0, "")
			objForm.Freeze(False)
		Catch ex As Exception
			Logger.Ex(ex, "", True)
		End Try
	End Sub

End Class
