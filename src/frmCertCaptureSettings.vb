' Manages a settings form for the certificate-capture connection in the SAP Business One UI. The
' menu handler shows the form if it is already open, or loads it from XML, binds it to the
' settings row whose Code is "1" and shows it in OK mode. The test and load buttons both request
' an auth token and wait for it. On success, the returned strings fill the company combo box, and
' the saved client code stays selected when it is in the list. Exceptions are logged and not
' rethrown.
Option Compare Text

Imports Valrabex.AvataxLogic.CertCapture

Public Class frmCertCaptureSettings

    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Fetching an unopened form by UID throws, so the outer Catch is what loads the form from
        ' XML.
        If Not pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form = Nothing
            Try
                oForm = SBO_Application.Forms.Item("VALRABEX_ATX_CerCap")
                oForm.Visible = True
            Catch
                Try
                    LoadXmlObject("VALRABEX_AvaTaxCertCaptureConnSettings")
                    oForm = SBO_Application.Forms.Item("VALRABEX_ATX_CerCap")
                    ' The external site link is hidden in hosted environments.
                    If SBO_Application.IsHostedEnvironment Then oForm.Items.Item("lnkSite").Visible = False
                    Dim oConds As New SAPbouiCOM.Conditions
                    Dim oCond As SAPbouiCOM.Condition

                    ' The form is bound to only the settings row whose Code is "1".
                    oCond = oConds.Add()
                    oCond.Alias = "Code"
                    oCond.CondVal = "1"
                    oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_CERTCAP").Query(oConds)
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    ' Only OK mode is supported here; the load button later switches the form to
                    ' update mode itself.
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
                    oForm.Visible = True
                Catch ex2 As Exception
                    Logger.Ex(ex2, "", True)
                End Try
            End Try
        End If
    End Sub

    Public Shared Sub Main_Events(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub Event_ItemPressed(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim objForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)
            Select Case pVal.ItemUID
                Case "btnTest"
                    If pVal.BeforeAction = True Then
                        Exit Sub
                    End If
                    ' Reading Result blocks the UI thread until the token task finishes; any
                    ' exception it raises is caught and logged below.
                    Dim authResult = CertCaptureClient.AuthGetToken().Result

                    If authResult.succeed Then
                        AvataxCommonBiz.SetStatusBarMessage("Connection to CertCapture succeed", "success", "", False, False)
                        ' The test button fills the combo but leaves the mode unchanged, so the
                        ' form is not marked as changed.
                        LoadCompanies(authResult.returnObject)
                    Else
                        AvataxCommonBiz.SetStatusBarMessage("Connection error: " & authResult.error, "error", "", False, False)
                    End If
                Case "btnLoadCmp"
                    If pVal.BeforeAction = True Then
                        Exit Sub
                    End If
                    Dim authResult = CertCaptureClient.AuthGetToken().Result

                    If authResult.succeed Then
                        LoadCompanies(authResult.returnObject)
                        ' Switching from OK to update mode lets the newly loaded combo selection
                        ' be saved.
                        If objForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then objForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    Else
                        AvataxCommonBiz.SetStatusBarMessage("Connection error: " & authResult.error, "error", "", False, False)
                    End If
                Case "lnkSite"
                    If pVal.BeforeAction = True Then
                        Exit Sub
                    End If
                    Process.Start("https://app.certcapture.com/dashboard")
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    Private Shared Sub LoadCompanies(list As List(Of String))
        Try
            Dim oCombo As SAPbouiCOM.ComboBox = CType(SBO_Application.Forms.Item("VALRABEX_ATX_CerCap").Items.Item("cmbCompId").Specific, SAPbouiCOM.ComboBox)
            Dim validValues = oCombo.ValidValues
            ' Old values are cleared first, because adding a value that already exists to a combo
            ' box fails.
            ComboData.ClearValidValues(validValues)
            For Each clientData As String In list
                oCombo.ValidValues.Add(clientData, clientData)
            Next

            Dim currentSettings As CertCaptureSettings = CertCaptureSettings.GetSettings()

            ' For the list {"A","B"}, a saved code "B" selects B, while a saved code "C" selects A
            ' by index 0. An empty list makes the index select throw, and that exception is
            ' logged.
            If list.Contains(currentSettings.ClientCode) Then
                oCombo.Select(currentSettings.ClientCode)
            Else
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
