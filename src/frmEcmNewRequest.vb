' Builds and sends an ECM certificate request for one business partner from a SAP Business One
' form. OpenForm checks the user's permission, then shows the form if it is already open or loads
' it and fills its combos. Main_Events routes item presses, combo changes and choose-from-list
' results to handlers. All form state lives in row 0 of the "dt" data table: each link fetches a
' list from EcmClient and opens frmCfl, whose callback writes display text plus a "req" column
' into dt. PostRequest validates those columns, asks for confirmation, builds one
' CreateCertExpressInvitationModel, sends it, and clears the fields when the send succeeds.
Option Compare Text

Imports Avalara.AvaTax.RestClient

Public Class frmEcmNewRequest

  ''' <summary>
  ''' Unique id under which the form is loaded and looked up; every handler except the event
  ''' callbacks finds the form through it.
  ''' </summary>
  Private Shared formId As String = "VALRABEX_ATX_ECM_NREQ"

  Public Shared Sub OpenForm()
    Dim oForm As SAPbouiCOM.Form

    Try
      ' Without the permission the form is neither shown nor loaded.
      If False = Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxCertCapture") Then
        HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Return
      End If

      ' Forms.Item throws when no form with this id is open, so the outer Catch below is the path
      ' that creates the form; an already open form is only made visible again.
      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Visible = True
    Catch ex As System.Exception
      Try

        ' Loads the form definition, after which the form can be fetched by formId; if the lookup
        ' still fails, the method gives up silently.
        GlobalFunctions.LoadXmlObject("VALRABEX_EcmNewReq")
        Try
          oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
        Catch e As Exception
          Return
        End Try

        ' Adds the single row that every GetValue and SetValue in this class addresses as row 0.
        oForm.DataSources.DataTables.Item("dt").Rows.Add(1)

        ' These values are the strings that SetOptionSelected, ValidateBeforePostRequest and
        ' PostRequest compare against; selecting index 0 makes "letterOnly" the starting option.
        Dim cmbType As SAPbouiCOM.ComboBox = TryCast(oForm.Items.Item("cmbtype").Specific, SAPbouiCOM.ComboBox)
        Call cmbType.ValidValues.Add("letterOnly", "Cover letter only")
        Call cmbType.ValidValues.Add("letterwcustom", "Cover letter with custom email")
        Call cmbType.ValidValues.Add("expexc", "Exposure zone and exempt reason")
        Call cmbType.SelectExclusive(0, SAPbouiCOM.BoSearchKey.psk_Index)

        Dim cmbDtype As SAPbouiCOM.ComboBox = TryCast(oForm.Items.Item("cmbdtype").Specific, SAPbouiCOM.ComboBox)
        ' The value strings, not the empty descriptions, are what PostRequest maps to a delivery
        ' method.
        Call cmbDtype.ValidValues.Add("Email", "")
        Call cmbDtype.ValidValues.Add("Fax", "")
        Call cmbDtype.ValidValues.Add("Download", "")
        Call cmbDtype.SelectExclusive(0, SAPbouiCOM.BoSearchKey.psk_Index)

        ' Applies field visibility for the starting option before the form is first shown.
        SetOptionSelected()

        oForm.Visible = True

      Catch e As System.Exception
        Logger.Ex(e)
      End Try
    End Try
  End Sub

  Public Shared Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Try
      ' Event types other than these three are ignored.
      Select Case pVal.EventType
        Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
          Event_ItemPressed(FormUID, pVal, BubbleEvent)
        Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
          Event_ComboSelect(FormUID, pVal, BubbleEvent)
        Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
          Event_ChooseFromList(FormUID, pVal, BubbleEvent)
      End Select
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Try
      ' Acts only after the list has closed, when the selection is available.
      If pVal.BeforeAction = False Then
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
        Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
        oCFLEvento = pVal
        Dim oCFL As SAPbouiCOM.ChooseFromList
        oCFL = oForm.ChooseFromLists.Item(oCFLEvento.ChooseFromListUID)
        Dim oDataTable As SAPbouiCOM.DataTable
        oDataTable = oCFLEvento.SelectedObjects
        ' SelectedObjects is Nothing when nothing was chosen, so dt keeps its previous partner.
        If oDataTable Is Nothing Then
          Exit Sub
        End If
        If oCFLEvento.ChooseFromListUID = "cflbp" Then
          ' "bp" holds the CardCode that PostRequest sends; "reqbp" holds a JSON object such as
          ' {"customer_number": "C001"}, which validation only tests for emptiness.
          oForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, oDataTable.GetValue("CardCode", 0))
          Dim bpJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject
          bpJson.Add("customer_number", oDataTable.GetValue("CardCode", 0).ToString())
          oForm.DataSources.DataTables.Item("dt").SetValue("reqbp", 0, bpJson.ToString())
        End If
      End If

    Catch ex As Exception
      Logger.Ex(ex)
    End Try
  End Sub
  Private Shared Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Try
      Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

      ' Each link opens its chooser, and the post button sends the request, only on the
      ' after-action pass, once the press has completed.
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
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub

  Private Shared Sub Event_ComboSelect(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Try
      Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
      Select Case pVal.ItemUID
        ' This matches the item created as "cmbtype" because Option Compare Text makes the Select
        ' Case comparison case-insensitive.
        Case "cmbType"
          If pVal.BeforeAction Then

          Else
            SetOptionSelected()
          End If
      End Select
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub SetOptionSelected()
    Dim oForm As SAPbouiCOM.Form = Nothing
    Try
      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)

      ' Reads the option from dt's "type" column rather than from the combo object, so it sees the
      ' value the combo stores there.
      Dim selected As String = (oForm.DataSources.DataTables.Item("dt").GetValue("type", 0)).ToString()

      ' Each option shows only the fields it needs: the email for "letterwcustom", zones and
      ' reasons for "expexc", and none of them for "letterOnly". Any other value leaves visibility
      ' unchanged.
      If selected = "letterOnly" Then
        oForm.Items.Item("lblemail").Visible = False
        oForm.Items.Item("txtemail").Visible = False
        oForm.Items.Item("lblzone").Visible = False
        oForm.Items.Item("txtzone").Visible = False
        oForm.Items.Item("lnkselzone").Visible = False
        oForm.Items.Item("lblreas").Visible = False
        oForm.Items.Item("txtreas").Visible = False
        oForm.Items.Item("lnkselreas").Visible = False
      ElseIf selected = "letterwcustom" Then
        oForm.Items.Item("lblemail").Visible = True
        oForm.Items.Item("txtemail").Visible = True
        oForm.Items.Item("lblzone").Visible = False
        oForm.Items.Item("txtzone").Visible = False
        oForm.Items.Item("lnkselzone").Visible = False
        oForm.Items.Item("lblreas").Visible = False
        oForm.Items.Item("txtreas").Visible = False
        oForm.Items.Item("lnkselreas").Visible = False
      ElseIf selected = "expexc" Then
        oForm.Items.Item("lblemail").Visible = False
        oForm.Items.Item("txtemail").Visible = False
        oForm.Items.Item("lblzone").Visible = True
        oForm.Items.Item("txtzone").Visible = True
        oForm.Items.Item("lnkselzone").Visible = True
        oForm.Items.Item("lblreas").Visible = True
        oForm.Items.Item("txtreas").Visible = True
        oForm.Items.Item("lnkselreas").Visible = True
      End If

      oForm.Freeze(False)

    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  ''' <summary>
  ''' Disables or enables Post and Cancel together so the user cannot post or close the form while a
  ''' list is being fetched.
  ''' </summary>
  Private Shared Sub SetControlsStatus(status As Boolean)
    Try
      Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)
      oForm.Items.Item("btnpost").Enabled = status
      oForm.Items.Item("2").Enabled = status 'Cancel
      oForm.Freeze(False)
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub OpenCflCoverLetters()
    Dim oForm As SAPbouiCOM.Form = Nothing
    Dim cflData As New List(Of CflData)
    Try
      ' Disabled before the call and re-enabled in Finally, which runs on every exit, including
      ' the early Returns below.
      SetControlsStatus(False)

      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)

      Dim result As Valrabex.Common.FunctionResult = Valrabex.AvataxLogic.Ecm.EcmClient.CoverLettersGetAll()
      ' The cast happens before the success check, but the list is only used after succeed is
      ' confirmed.
      Dim letters As List(Of CoverLetterModel) = TryCast(result.returnObject, List(Of CoverLetterModel))

      If result.succeed = False Then
        AvataxCommonBiz.SetStatusBarMessage("Error getting cover letters:  " & result.error, "error")
        Return
      End If

      If letters.Count < 1 Then
        AvataxCommonBiz.SetStatusBarMessage("No records found", "warning")
        Return
      End If

      For Each letter As CoverLetterModel In letters
        Dim cfl As CflData = New CflData()
        cfl.Id = letter.id.ToString()
        cfl.Name = letter.title.ToString()
        cfl.Desc = letter.description.ToString()

        cflData.Add(cfl)
      Next

      ' Single selection; SetCflCoverLetters is handed to frmCfl as the routine that receives the
      ' chosen rows.
      frmCfl.Load("Select cover letter", frmCfl.SelectionMode.Single, cflData, AddressOf SetCflCoverLetters)
    Catch e As Exception
      Logger.Ex(e)
    Finally
      oForm.Freeze(False)
      SetControlsStatus(True)
    End Try
  End Sub
  Public Shared Sub SetCflCoverLetters(ByVal cflData As List(Of CflData))
    Dim oForm As SAPbouiCOM.Form = Nothing
    Try
      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")

      ' Uses only the first chosen row; an empty selection leaves the previous letter in place.
      If cflData.Count > 0 Then
        ' The title goes into "letter", which PostRequest sends as coverLetterTitle; "reqletter"
        ' holds {"id": ...} and serves only as the non-empty marker that validation checks.
        dt.SetValue("letter", 0, cflData(0).Name)

        Dim letterJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject
        letterJson.Add("id", cflData(0).Id)
        oForm.DataSources.DataTables.Item("dt").SetValue("reqletter", 0, letterJson.ToString())
      End If
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub OpenCflExposureZones()
    Dim oForm As SAPbouiCOM.Form = Nothing
    Dim cflData As New List(Of CflData)
    Try
      SetControlsStatus(False)

      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)

      Dim result As Valrabex.Common.FunctionResult = Valrabex.AvataxLogic.Ecm.EcmClient.ExposureZonesGetAll()
      Dim zones As List(Of ExposureZoneModel) = TryCast(result.returnObject, List(Of ExposureZoneModel))

      If result.succeed = False Then
        AvataxCommonBiz.SetStatusBarMessage("Error getting exposure zones:  " & result.error, "error")
        Return
      End If

      If zones.Count < 1 Then
        AvataxCommonBiz.SetStatusBarMessage("No records found", "warning")
        Return
      End If

      For Each zone As ExposureZoneModel In zones
        Dim cfl As CflData = New CflData()
        cfl.Id = zone.id.ToString()
        cfl.Name = zone.name.ToString()
        cfl.Desc = zone.description.ToString()

        cflData.Add(cfl)
      Next

      ' Multiple selection; the chosen rows come back through SetCflExposureZones.
      frmCfl.Load("Select exposure zones", frmCfl.SelectionMode.Multiple, cflData, AddressOf SetCflExposureZones)
    Catch e As Exception
      Logger.Ex(e)
    Finally
      oForm.Freeze(False)
      SetControlsStatus(True)
    End Try
  End Sub
  Public Shared Sub SetCflExposureZones(ByVal cflData As List(Of CflData))
    Dim oForm As SAPbouiCOM.Form = Nothing
    Dim dt As SAPbouiCOM.DataTable
    Dim lblzone As String
    Dim reqzones As String = ""
    Try
      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      dt = oForm.DataSources.DataTables.Item("dt")
      lblzone = ""

      ' Joins names and ids with ", " and then drops the trailing two characters. For example,
      ' zones 3 "A" and 7 "B" give zone "A, B" and reqzones "3, 7".
      For Each cfl As CflData In cflData
        lblzone = lblzone & cfl.Name & ", "
        reqzones = reqzones & cfl.Id & ", "
      Next

      If cflData.Count > 0 Then
        lblzone = lblzone.Substring(0, lblzone.Length - 2)
        reqzones = reqzones.Substring(0, reqzones.Length - 2)
      End If

      ' An empty selection writes empty strings, clearing earlier zones, so validation rejects
      ' "expexc" until zones are chosen again.
      dt.SetValue("zone", 0, lblzone)
      dt.SetValue("reqzones", 0, reqzones)
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub OpenCflExemptReasons()
    Dim oForm As SAPbouiCOM.Form = Nothing
    Dim cflData As New List(Of CflData)
    Try
      SetControlsStatus(False)

      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)

      Dim result As Valrabex.Common.FunctionResult = Valrabex.AvataxLogic.Ecm.EcmClient.ExemptReasonsGetAll()
      Dim reasons As List(Of ExemptionReasonModel) = TryCast(result.returnObject, List(Of ExemptionReasonModel))

      If result.succeed = False Then
        AvataxCommonBiz.SetStatusBarMessage("Error getting exempt reasons:  " & result.error, "error")
        Return
      End If

      If reasons.Count < 1 Then
        AvataxCommonBiz.SetStatusBarMessage("No records found", "warning")
        Return
      End If

      For Each reason As ExemptionReasonModel In reasons
        Dim cfl As CflData = New CflData()
        cfl.Id = reason.id.ToString()
        cfl.Name = reason.name.ToString()
        ' Reasons carry only a name, so the name also serves as the description.
        cfl.Desc = reason.name.ToString()

        cflData.Add(cfl)
      Next

      ' Multiple selection; SetCflExemptReasons stores the result.
      frmCfl.Load("Select exempt reasons", frmCfl.SelectionMode.Multiple, cflData, AddressOf SetCflExemptReasons)

    Catch e As Exception
      Logger.Ex(e)
    Finally
      oForm.Freeze(False)
      SetControlsStatus(True)
    End Try
  End Sub
  Public Shared Sub SetCflExemptReasons(ByVal cflData As List(Of CflData))
    Dim oForm As SAPbouiCOM.Form = Nothing
    Dim dt As SAPbouiCOM.DataTable
    Dim lblreason As String
    Dim reqreasons As String = ""

    Try
      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      dt = oForm.DataSources.DataTables.Item("dt")
      lblreason = ""

      ' Uses the same join-and-trim as the zones. For example, ids 2 and 5 give reqreasons "2, 5";
      ' an empty selection clears both columns.
      For Each cfl As CflData In cflData
        lblreason = lblreason & cfl.Name & ", "
        reqreasons = reqreasons & cfl.Id & ", "
      Next

      If cflData.Count > 0 Then
        reqreasons = reqreasons.Substring(0, reqreasons.Length - 2)
        lblreason = lblreason.Substring(0, lblreason.Length - 2)
      End If

      dt.SetValue("reason", 0, lblreason)
      dt.SetValue("reqreasons", 0, reqreasons)
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
  Private Shared Sub PostRequest()
    Dim oForm As SAPbouiCOM.Form = Nothing
    Try

      oForm = HandleSAPB1.SBO_Application.Forms.Item(formId)
      ' The form is frozen before validation, and Finally unfreezes it on the early Returns as
      ' well.
      oForm.Freeze(True)
      Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")

      If Not ValidateBeforePostRequest() Then
        Return
      End If

      ' MessageBox returns the 1-based index of the pressed button, so 1 means "Yes".
      If (HandleSAPB1.SBO_Application.MessageBox("Confirm to post this request to ECM", 4, "Yes", "No")) <> 1 Then
        Return
      End If

      Dim cert As CreateCertExpressInvitationModel = New CreateCertExpressInvitationModel()
      cert.coverLetterTitle = (dt.GetValue("letter", 0)).ToString()

      Dim deliveryType As String = (dt.GetValue("dtype", 0)).ToString()

      ' A delivery type matching none of these leaves deliveryMethod at the model's default.
      If deliveryType = "Email" Then
        cert.deliveryMethod = CertificateRequestDeliveryMethod.Email
      ElseIf deliveryType = "Fax" Then
        cert.deliveryMethod = CertificateRequestDeliveryMethod.Fax
      ElseIf deliveryType = "Download" Then
        cert.deliveryMethod = CertificateRequestDeliveryMethod.Download
      End If

      Dim certs As List(Of CreateCertExpressInvitationModel)
      certs = New List(Of CreateCertExpressInvitationModel)
      ' The cert object is added before its recipient, reasons or zones are set; the list holds
      ' that same object, so the later assignments still reach the request.
      certs.Add(cert)

      Dim selected As String = (dt.GetValue("type", 0)).ToString()

      If selected = "letterOnly" Then

      ElseIf selected = "letterwcustom" Then
        cert.recipient = (dt.GetValue("email", 0)).ToString()
      ElseIf selected = "expexc" Then
        ' Splitting "2, 5" on commas gives "2" and " 5"; Integer.Parse accepts the leading space,
        ' giving [2, 5].
        Dim reas As String() = (dt.GetValue("reqreasons", 0)).ToString().Split(","c)
        Dim listReasons As List(Of Integer) = reas.[Select](Function(str) Integer.Parse(str)).ToList()
        Dim zon As String() = (dt.GetValue("reqzones", 0)).ToString().Split(","c)
        Dim listZones As List(Of Integer) = zon.[Select](Function(str) Integer.Parse(str)).ToList()
        cert.exemptReasons = New List(Of Integer)(listReasons)
        cert.exposureZones = New List(Of Integer)(listZones)
      End If

      ' Sends the CardCode from "bp", not the JSON held in "reqbp".
      Dim result As Valrabex.Common.FunctionResult = Valrabex.AvataxLogic.Ecm.EcmClient.InvitationRequestSend((dt.GetValue("bp", 0)).ToString(), certs)
      ' On failure the fields stay filled, so the user can post again without re-entering them.
      If result.succeed = False Then
        AvataxCommonBiz.SetStatusBarMessage("Error posting request:  " & result.error, "error")
        Return
      End If

      ClearData()
      AvataxCommonBiz.SetStatusBarMessage("Request successfully posted", "success")

    Catch e As Exception
      Logger.Ex(e)
    Finally
      oForm.Freeze(False)
    End Try
  End Sub
  ''' <summary>
  ''' Checks the fields in a fixed order and stops at the first failure with its own status message:
  ''' partner, then cover letter, then the fields the chosen option needs. An exception counts as
  ''' failure, so PostRequest does not send.
  ''' </summary>
  Private Shared Function ValidateBeforePostRequest() As Boolean
    Try
      Dim dt As SAPbouiCOM.DataTable = HandleSAPB1.SBO_Application.Forms.Item(formId).DataSources.DataTables.Item("dt")

      'validate bp
      If (dt.GetValue("reqbp", 0)).ToString() = "" Then
        AvataxCommonBiz.SetStatusBarMessage("Select a business partner", "error")
        Return False
      End If

      'validate cover letter
      If (dt.GetValue("reqletter", 0)).ToString() = "" Then
        AvataxCommonBiz.SetStatusBarMessage("Select a cover letter", "error")
        Return False
      End If

      'validations to select an option
      Dim selected As String = (dt.GetValue("type", 0)).ToString()

      ' "letterOnly" needs nothing beyond the partner and the letter.
      If selected = "letterOnly" Then

      ElseIf selected = "letterwcustom" Then
        If (dt.GetValue("email", 0)).ToString() = "" Then
          AvataxCommonBiz.SetStatusBarMessage("Complete a custom email", "error")
          Return False
        End If
      ElseIf selected = "expexc" Then
        If (dt.GetValue("reqzones", 0)).ToString() = "" Then
          AvataxCommonBiz.SetStatusBarMessage("Select exposure zones", "error")
          Return False
        End If
        If (dt.GetValue("reqreasons", 0)).ToString() = "" Then
          AvataxCommonBiz.SetStatusBarMessage("Select exempt reasons", "error")
          Return False
        End If
      End If

      Return True
    Catch e As Exception
      Logger.Ex(e)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Resets both the display and the "req" columns so validation starts from empty. "type" and
  ''' "dtype" are not reset, so the next request keeps the same option and delivery method.
  ''' </summary>
  Private Shared Sub ClearData()
    Try
      Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formId)
      oForm.Freeze(True)
      Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")
      dt.SetValue("bp", 0, "")
      dt.SetValue("letter", 0, "")
      dt.SetValue("email", 0, "")
      dt.SetValue("zone", 0, "")
      dt.SetValue("reason", 0, "")
      dt.SetValue("reqreasons", 0, "")
      dt.SetValue("reqzones", 0, "")
      dt.SetValue("reqletter", 0, "")
      dt.SetValue("reqbp", 0, "")
      oForm.Freeze(False)
    Catch e As Exception
      Logger.Ex(e)
    End Try
  End Sub
End Class
