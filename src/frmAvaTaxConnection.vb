' Opens and drives the AvaTax connection settings form. Text compare mode makes the string
' comparisons in this file case-insensitive, including the item IDs and the company code match.
' MenuEvent either shows the form that is already open or builds it from XML and loads the
' settings record with Code 1. Main_Events routes item presses and combo selections to handlers
' for saving, opening the admin site, testing the connection and filling the company list. After
' any successful data operation, FormDataEvent reloads AvataxSettings so the in-memory settings
' follow what was saved.
Option Compare Text

Imports Valrabex.AvataxLogic
Imports Valrabex.Common
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Class frmAvaTaxConnection

    ''' <summary>
    ''' Unique form ID that is used both to find an already open form and to fill the company combo.
    ''' </summary>
    Private Shared formId As String = "VALRABEX_ATX_CONN"

    Public Shared Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            Try
                ' Users without the permission get only a status bar error, and the form is never
                ' opened.
                If Not Data.CheckUserHasPermission("AvataxSettings") Then
                    SBO_Application.StatusBar.SetText("You don't have authorization for changing Avatax settings", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                    Return
                End If
                ' Forms.Item throws when no form with this ID exists, and the outer Catch then
                ' creates the form, so reopening the menu just shows the form that is already
                ' open.
                oForm = SBO_Application.Forms.Item(formId)
                oForm.Visible = True
            Catch
                Try
                    LoadXmlObject("VALRABEX_AvaTaxConnSettings")
                    Try
                        oForm = SBO_Application.Forms.Item("VALRABEX_ATX_CONN")
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    oForm.Visible = True

                    ' Grouping the option buttons makes each pair behave as a single choice.
                    CType(oForm.Items.Item("rbAccount").Specific, SAPbouiCOM.OptionBtn).GroupWith("rbUserName")
                    CType(oForm.Items.Item("opSandbox").Specific, SAPbouiCOM.OptionBtn).GroupWith("opProd")

                    ' In a hosted environment the link button is hidden, because it opens a
                    ' browser.
                    If SBO_Application.IsHostedEnvironment Then oForm.Items.Item("btnLink").Visible = False
                    oForm.Items.Item("btnLink").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("btnLink").ForeColor = RGB(0, 0, 255)

                    Dim oConds As SAPbouiCOM.Conditions = New SAPbouiCOM.Conditions
                    Dim oCond As SAPbouiCOM.Condition = oConds.Add
                    oCond.Alias = "Code"
                    oCond.CondVal = "1"
                    oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    ' Each of the four settings tables is queried with the same Code = 1
                    ' condition, so the form always shows the single settings record.
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").Query(oConds)

                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET1").Query(oConds)
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET2").Query(oConds)
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET3").Query(oConds)

                    oForm.Mode = BoFormMode.fm_OK_MODE
                    ' The form supports only OK mode, and editing moves it into update mode, which
                    ' the "1" button handler checks for.
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok

                Catch ex As Exception
                    Logger.Ex(ex)
                End Try
            End Try
        End If
    End Sub

    Public Shared Sub Main_Events(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Event_ComboSelect(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    Private Shared Sub Event_ItemPressed(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form
            oForm = SBO_Application.Forms.Item(FormUID)

            Select Case pVal.ItemUID
                ' Button "1" acts only before the action and only in update mode, so SetCompanyId
                ' runs before the changed settings are saved, and pressing it in OK mode does
                ' nothing.
                Case "1"
                    If pVal.BeforeAction = False Then Exit Sub
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then Exit Sub
                    SetCompanyId(oForm)

                Case "btnLink"
                    If pVal.BeforeAction = True Then Exit Sub

                    ' The site that opens matches the environment held in the loaded settings,
                    ' sandbox or production.
                    If AvataxSettings.AvataxEnvironment = Avalara.AvaTax.RestClient.AvaTaxEnvironment.Sandbox Then
                        Diagnostics.Process.Start(New ProcessStartInfo With {.FileName = "https://sandbox.admin.avalara.com/", .UseShellExecute = True})
                    Else
                        Diagnostics.Process.Start(New ProcessStartInfo With {.FileName = "https://admin.avalara.com/", .UseShellExecute = True})
                    End If

                ' The company list is refreshed before the default press handling continues.
                Case "btnLoadCmp"
                    If pVal.BeforeAction = False Then Exit Sub

                    LoadCompanies()

                Case "btntest"
                    If pVal.BeforeAction Then Exit Sub
                    ' Ping returns a result object, and on success its returnObject text is shown,
                    ' otherwise its error text, in both the status bar and a message box.
                    Dim res = AvataxCommon.Ping
                    If res.succeed = True Then
                        AvataxCommonBiz.SetStatusBarMessage(res.returnObject.ToString, "success", "PingAvaTax")
                        SBO_Application.MessageBox(res.returnObject.ToString, 1, "Ok")
                    Else
                        AvataxCommonBiz.SetStatusBarMessage(res.error, "error", "PingAvaTax")
                        SBO_Application.MessageBox(res.error, 1, "Ok")
                    End If
            End Select
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    Public Shared Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            ' Settings are reloaded only after an action has finished successfully, never before
            ' it or after a failed one.
            If BusinessObjectInfo.BeforeAction = False And BusinessObjectInfo.ActionSuccess Then
                AvataxSettings.Load()
            End If
        Catch ex As Exception
            Logger.Ex(ex)
            AvataxCommonBiz.SetStatusBarMessage(ex.Message, "error", "FormDataEvent")
        End Try
    End Sub

    Private Shared Sub LoadCompanies()
        Try
            Dim funRes = AvataxCommon.GetCompanies
            If funRes.succeed = False Then
                Globals.SBOApplication.StatusBar.SetText(funRes.error, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                Return
            End If
            Dim cmbCmpCod = CType(SBO_Application.Forms.Item(formId).Items.Item("cmbCmpCod").Specific, SAPbouiCOM.ComboBox)
            ' Old values are cleared first, so repeated loads do not add the same company code
            ' twice.
            ComboData.ClearValidValues(cmbCmpCod.ValidValues)
            Dim companies = DirectCast(funRes.returnObject, System.Collections.Generic.List(Of Avalara.AvaTax.RestClient.CompanyModel))
            For Each c In companies
                ' The value is the company code and the description is the name followed by the
                ' id, so a company named Main with id 7 shows as "Main (7)".
                cmbCmpCod.ValidValues.Add(c.companyCode, c.name & " (" & c.id.ToString & ")")
            Next
            ' The saved company code is selected if the service returned it, otherwise the first
            ' entry in the list is selected.
            If companies.Where(Function(x) x.companyCode = AvataxSettings.CompanyCode).Count > 0 Then
                cmbCmpCod.Select(AvataxSettings.CompanyCode, BoSearchKey.psk_ByValue)
            Else
                cmbCmpCod.Select(0, BoSearchKey.psk_Index)
            End If
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub
End Class
