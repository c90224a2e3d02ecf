' Receives the SAP Business One UI events for the add-in through the WithEvents SBO_Application
' field and sends each one to the form handler that owns it. Menu, form-data and item events do
' nothing until the shared oStarted flag is True. Menu events are also blocked while GetModal
' names an open form. Routing is by menu UID or FormTypeEx. Some handlers are shared members
' called on their type, while others get a new object for each event, so fields of those objects
' do not last from one event to the next. Option Compare Text makes every string Select Case here
' ignore case.
Option Compare Text
Imports SAPbouiCOM
Imports Avatax.GlobalObjects
Imports Valrabex
Public Module HandleSAPB1
    ''' <summary>
    ''' The Handles clauses below only fire once this field has been assigned the UI Application
    ''' object.
    ''' </summary>
    Public WithEvents SBO_Application As SAPbouiCOM.Application
    Private Sub SBO_Application_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBO_Application.AppEvent
        If (EventType = BoAppEventTypes.aet_LanguageChanged) Then
            Dim objInitialize As New Initialize
            objInitialize.AddMainMenu()
        End If
        ' Company change, shutdown and server termination each call Application.Exit, which ends
        ' the Windows Forms message loop, so the add-in does not carry on against another company
        ' or a closed client.
        If (EventType = BoAppEventTypes.aet_CompanyChanged) Then
            System.Windows.Forms.Application.Exit()
        End If
        If (EventType = BoAppEventTypes.aet_ShutDown) Then
            System.Windows.Forms.Application.Exit()
        End If
        If (EventType = BoAppEventTypes.aet_ServerTerminition) Then
            System.Windows.Forms.Application.Exit()
        End If
    End Sub
    Private Sub SBO_Application_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBO_Application.MenuEvent
        Try
            If oStarted = False Then Exit Sub
            ' While an add-in modal form is open, every menu click is cancelled and focus goes
            ' back to that form. GetModal is read twice, so it must return the same UID both
            ' times.
            If Not GetModal() = "" Then
                BubbleEvent = False
                SBO_Application.Forms.Item(GetModal).Select() : Exit Sub
            End If
            ' The connection and Ecm handlers are called on their type. The settings, bulk
            ' validator, document wizard and reconcile handlers get a new object for each click.
            Select Case pVal.MenuUID
                Case "VALRABEX_AvaTaxMnConn" : frmAvaTaxConnection.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_EcmCust" : frmEcmCustomers.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_EcmCert" : frmEcmCertificates.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_EcmViewData" : frmEcmViewData.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_ECMRequests" : frmEcmRequests.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_AvaTaxMnSett" : Dim objfrmAvataxSettings As New frmAvataxSettings : objfrmAvataxSettings.MenuEvent_AvaTaxSettings(pVal, BubbleEvent)
                Case "VALRABEX_AvaTaxMnBpBV" : Dim objfrmAvataxBulkBpAddressValidator As New frmAvataxBulkBpAddressValidator : objfrmAvataxBulkBpAddressValidator.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_AvaTaxDGW" : Dim objfrmAvataxDocGenWiz As New frmAvataxDocGenWiz : objfrmAvataxDocGenWiz.MenuEvent(pVal, BubbleEvent)
                Case "VALRABEX_AvaTaxRCP" : Dim objfrmAvataxReconcilePostingDocuments As New frmAvataxReconcilePostingDocuments : objfrmAvataxReconcilePostingDocuments.MenuEvent(pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Private Sub SBO_Application_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBO_Application.FormDataEvent
        If oStarted = True Then
            ' Data-load events are ignored. All other data events go on, but only for the listed
            ' document forms or the connection form.
            If Not BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_LOAD Then
                Select Case BusinessObjectInfo.FormTypeEx
                    Case "133", "60090", "60091", "139", "179", "65300"
                        If Not (AvataxLogic.AvataxSettings.AvataxMode = AvataxLogic.AvataxSettings.AvataxModeType.Disabled) Then
                            ' The empty Then branch skips form type 65300 unless CalcInARDPenabled
                            ' is True. Every other listed form goes to SapForms whenever the
                            ' Avatax mode is not Disabled.
                            If BusinessObjectInfo.FormTypeEx = "65300" And AvataxLogic.AvataxSettings.CalcInARDPenabled = False Then
                            Else
                                Dim objSapForms As New SapForms
                                objSapForms.FormDataEvent(BusinessObjectInfo, BubbleEvent)
                            End If
                        End If
                    Case "VALRABEX_ATX_CONN" : frmAvaTaxConnection.FormDataEvent(BusinessObjectInfo, BubbleEvent)
                End Select
            End If
        End If
    End Sub
    Private Sub SBO_Application_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBO_Application.ItemEvent
        If oStarted = True Then
            ' An exception in any handler is logged and swallowed, and BubbleEvent keeps whatever
            ' value the handler last set.
            Try
                Select Case pVal.FormTypeEx
                    Case "VALRABEX_ATX_RCP" : Dim objfrmAvataxReconcilePostingDocuments As New frmAvataxReconcilePostingDocuments : objfrmAvataxReconcilePostingDocuments.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_DGW" : Dim objfrmAvataxDocGenWiz As New frmAvataxDocGenWiz : objfrmAvataxDocGenWiz.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_BPBV" : Dim objfrmAvataxBulkBpAddressValidator As New frmAvataxBulkBpAddressValidator : objfrmAvataxBulkBpAddressValidator.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_CONN" : frmAvaTaxConnection.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_ECM_CUST" : frmEcmCustomers.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_ECM_CERT" : frmEcmCertificates.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_ECM_VWDT" : frmEcmViewData.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_ECM_REQ" : frmEcmRequests.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_ECM_NREQ" : frmEcmNewRequest.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_CFL" : frmCfl.ItemEvent(FormUID, pVal, BubbleEvent)
                    Case "VALRABEX_ATX_SETT" : Dim objfrmAvataxSettings As New frmAvataxSettings : objfrmAvataxSettings.Main_Events_AvaTaxSettings(FormUID, pVal, BubbleEvent)
                    ' The document form types are listed both with and without a leading minus
                    ' sign, and each goes to a new SapForms object. This list is wider than the
                    ' one in FormDataEvent.
                    Case "62", "133", "-133", "139", "-139", "140", "-140", "149", "-149", "179", "-179", "180", "-180", "134", "65300", "-65300", "60090", "-60090", "60091", "-60091", "13000000", "65021", "234234567", "-234234567"
                        '179 CreditNote
                        '140 delivery
                        '139 sales order
                        Dim objSapForms As New SapForms : objSapForms.Main_Events(FormUID, pVal, BubbleEvent)
                    Case "3007"
                        ' When FreightWindowHide is set, form type 3007 is kept hidden. On a
                        ' print-layout-key or resize event, the form is stored in FreightForm and
                        ' made invisible. The resize is also cancelled, so the client does not go
                        ' on with its own handling of it.
                        If AvataxLogic.Globals.FreightWindowHide Then
                            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_PRINT_LAYOUT_KEY Or pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
                                AvataxLogic.Globals.FreightForm = AvataxLogic.Globals.SBOApplication.Forms.Item(pVal.FormUID)
                                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
                                    BubbleEvent = False
                                End If
                                If AvataxLogic.Globals.FreightForm.Visible Or AvataxLogic.Globals.FreightForm.VisibleEx Then
                                    AvataxLogic.Globals.FreightForm.Visible = False : AvataxLogic.Globals.FreightForm.VisibleEx = False
                                End If
                            End If
                        End If
                End Select
            Catch ex As Exception : Logger.Ex(ex, "", True)
            End Try
        End If
    End Sub
End Module
