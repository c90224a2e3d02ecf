' Connects SAP Business One UI events on sales-document and address forms to AvaTax tax
' calculation and address validation. Main_Events routes item events: Enter and presses of item
' "1" run CalculateTax, form loads add the custom buttons, and presses of those buttons run
' calculation, preview or validation. FormDataEvent recalculates after a successful add on five
' document types. Both paths ask CheckMustCalculate, which stores the user's decision in the
' form's "warning" user data source, and CheckFormStatus, which needs document lines. Outcomes
' flow back through BubbleEvent and Globals.VisualCalculationBubbleEvent. Option Compare Text
' makes every string comparison here case-insensitive, including the "Y", "N" and "C" flag checks.
Option Compare Text

Imports Valrabex.AvataxLogic.AvataxSettings
Imports Valrabex.AvataxLogic.Data.DocumentTypes
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex.Types
Imports Valrabex.AvataxLogic
Imports Valrabex.Common

Public Class SapForms

    ''' <summary>
    ''' Shared across all instances, and set only by Event_ItemPressed just before it hands the form
    ''' to a validation or calculation call. The other methods declare a local oForm that hides this
    ''' field.
    ''' </summary>
    Private Shared oForm As SAPbouiCOM.Form

    ''' <summary>
    ''' Handles only key-down, item-pressed and form-load events and ignores the rest. BubbleEvent
    ''' is passed ByRef to each handler, so a handler that sets it False cancels the SAP action.
    ''' Exceptions are logged here, so none reach the SAP event loop.
    ''' </summary>
    Public Sub Main_Events(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try

            With pVal
                Select Case .EventType
                    Case BoEventTypes.et_KEY_DOWN
                        Call Event_KeyDown(FormUID, pVal, BubbleEvent)
                    Case BoEventTypes.et_ITEM_PRESSED
                        Call Event_ItemPressed(FormUID, pVal, BubbleEvent)
                    Case BoEventTypes.et_FORM_LOAD
                        ' Form loads in print mode get no buttons and no installment handling.
                        If pVal.FormMode <> BoFormMode.fm_PRINT_MODE Then
                            Call Event_FormLoad(FormUID, pVal, BubbleEvent)
                        Else
                            Return
                        End If

                End Select

            End With
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try

    End Sub

    Private Sub Event_KeyDown(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim vCancelInvoice As Boolean = False
        Try
            ' Acts only before the action, on Enter (character code 13), when CalculateOnEnter is
            ' on and the event is not an inner event. Each listed type has a negative counterpart;
            ' CalculateTax switches a negative-type form to the positive-type form with the same
            ' TypeCount.
            If pVal.BeforeAction AndAlso pVal.CharPressed = "13" AndAlso Valrabex.AvataxLogic.AvataxSettings.CalculateOnEnter AndAlso pVal.InnerEvent = False Then
                Select Case pVal.FormTypeEx
                    Case "133", "139", "140", "141", "149", "179", "180", "181", "65300", "60090", "60091", "234234567", "-133", "-139", "-140", "-141", "-149", "-179", "-180", "-181", "-65300", "-60090", "-60091", "-234234567" ' A/R Invoice, A/R Reserve Invoice, Orders, Quotes, Delivery Notes, Credit Memo, Returns request and correction invoice
                        ' In EventSpecific mode, Enter never triggers a calculation.
                        If AvataxSettings.AvataxMode <> AvataxModeType.EventSpecific Then
                            ' vCancelInvoice is passed ByRef, and CalculateTax sets it for type
                            ' "133" forms. The value is discarded when this handler returns.
                            CalculateTax(FormUID, BubbleEvent, vCancelInvoice)
                            Exit Sub
                        End If
                End Select
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether tax should be calculated, using the "warning" user data source as a cache:
    ''' "" means undecided, "Y" means calculate and "N" means skip. Once a decision is stored, later
    ''' calls return it without prompting. FormDataEvent's Case Else clears the cache on forms of
    ''' other types. When auto calculation is on for the type, the result is "Y". For types "133",
    ''' "179", "65300", "60090" and "60091" with auto calculation off, the user is asked, unless the
    ''' "WARNING" setting is on, which stores "N". All other types store "N" silently.
    ''' </summary>
    Private Function CheckMustCalculate(ByVal formUID As String, ByVal formTypeEx As String) As Boolean
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(formUID)
        Dim mustCalculate As Boolean = False
        Dim cachedDecision As String
        Try
            ' Item throws when the data source does not exist yet, so the first call on a form
            ' lands in the Catch. There it creates a one-character short-text source and treats
            ' the decision as undecided.
            cachedDecision = oForm.DataSources.UserDataSources.Item("warning").Value
        Catch ex As Exception
            oForm.DataSources.UserDataSources.Add("warning", BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Item("warning").Value = ""
            cachedDecision = ""
        End Try

        Select Case cachedDecision
            Case ""
                If AvataxCommonBiz.GetAvaTaxAutoCalculation(formTypeEx) = False Then
                    If formTypeEx = "133" Or formTypeEx = "179" Or formTypeEx = "65300" Or formTypeEx = "60090" Or formTypeEx = "60091" Then
                        If AvataxCommonBiz.GetAvaTaxAutoCalculation("WARNING") = False Then
                            ' MessageBox returns the 1-based index of the clicked button, so 2 is
                            ' "No". Any other result, such as 1 for "Yes", stores "Y".
                            If HandleSAPB1.SBO_Application.MessageBox("Avatax auto calculation is disabled for this mandatory document. Do you want to calculate tax?", 1, "Yes", "No", "") = 2 Then
                                oForm.DataSources.UserDataSources.Item("warning").Value = "N"
                                mustCalculate = False
                            Else
                                oForm.DataSources.UserDataSources.Item("warning").Value = "Y"
                                mustCalculate = True
                            End If
                        Else
                            oForm.DataSources.UserDataSources.Item("warning").Value = "N"
                            mustCalculate = False
                        End If
                    Else
                        oForm.DataSources.UserDataSources.Item("warning").Value = "N"
                        mustCalculate = False
                    End If
                Else
                    oForm.DataSources.UserDataSources.Item("warning").Value = "Y"
                    mustCalculate = True
                End If
            Case "N"
                mustCalculate = False
            Case "Y"
                mustCalculate = True
        End Select
        Return mustCalculate
    End Function

    ''' <summary>
    ''' Runs after a successful FORM_DATA_ADD on five document types. In order, it checks the
    ''' must-calculate decision, skips object type "112", skips a repeated object key and confirms
    ''' the form has lines. It then reads the cancellation flag and calls VisualBiz with True as its
    ''' second argument; the button and key paths pass False there.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Dim vCancelInvoice As Boolean = False
        Try


            Select Case BusinessObjectInfo.FormTypeEx
                Case "133", "179", "60090", "60091", "65300"
                    If Not BusinessObjectInfo.BeforeAction And BusinessObjectInfo.ActionSuccess Then

                        ' The type check runs first, so only adds go on; updates and other data
                        ' events leave no mark on LastFormDataEventObjectKey.
                        If Not BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD Then
                            Exit Sub
                        End If

                        If CheckMustCalculate(BusinessObjectInfo.FormUID, BusinessObjectInfo.FormTypeEx) = True Then

                            If BusinessObjectInfo.Type = "112" Then
                                Exit Sub 'Again should not calculate when document draft is being created.
                            End If
                            ' Handles the same document key at most once in a row. The key is
                            ' recorded before calculating, so a failed calculation is not retried
                            ' for that key by a repeated event.
                            If Valrabex.AvataxLogic.Globals.LastFormDataEventObjectKey = BusinessObjectInfo.ObjectKey Then
                                Exit Sub
                            End If

                            Valrabex.AvataxLogic.Globals.LastFormDataEventObjectKey = BusinessObjectInfo.ObjectKey

                            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(BusinessObjectInfo.FormUID)
                            Dim mightBeDraft As Boolean = False

                            ' Only object types 13, 14 and 203 are checked by isDraftBeingCreated.
                            ' For every other type, draftBeingCreated stays False.
                            If BusinessObjectInfo.Type = 13 Or BusinessObjectInfo.Type = 14 Or BusinessObjectInfo.Type = 203 Then
                                mightBeDraft = True
                            End If

                            Dim draftBeingCreated As Boolean
                            If BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD And mightBeDraft = True And AvataxCommonBiz.isDraftBeingCreated(oForm) Then
                                draftBeingCreated = True
                            Else
                                draftBeingCreated = False
                            End If

                            ' True is passed as IsFormDataEvent, so the open-status check on "133"
                            ' is skipped and only the line count is enforced.
                            If CheckFormStatus(oForm, True).succeed = True Then
                                Try
                                    ' Forms "133" and "60091" read Canceled from OINV, and "179"
                                    ' reads it from ORIN. A read error is logged and leaves the
                                    ' flag unchanged, and forms "65300" and "60090" keep False.
                                    If (oForm.TypeEx = "133" Or oForm.TypeEx = "60091") Then
                                        If oForm.DataSources.DBDataSources.Item("OINV").GetValue("Canceled", 0) = "C" Then
                                            vCancelInvoice = True
                                        Else
                                            vCancelInvoice = False
                                        End If
                                    End If
                                Catch ex As Exception
                                    Logger.Ex(ex, "", True)
                                End Try
                                Try
                                    If (oForm.TypeEx = "179") Then
                                        If oForm.DataSources.DBDataSources.Item("ORIN").GetValue("Canceled", 0) = "C" Then
                                            vCancelInvoice = True
                                        Else
                                            vCancelInvoice = False
                                        End If
                                    End If
                                Catch ex As Exception
                                    Logger.Ex(ex, "", True)
                                End Try

                                ' The flag can become True only for "133", "60091" and "179". So
                                ' every form that reaches this point is calculated, and the flag
                                ' tells VisualBiz whether the document is a cancellation.
                                If vCancelInvoice = False Or (vCancelInvoice = True And (oForm.TypeEx = "133" Or oForm.TypeEx = "60091" Or oForm.TypeEx = "179")) Then
                                    If VisualBiz.VisualFormTaxCalculateAndSet(oForm, True, vCancelInvoice, draftBeingCreated, False).succeed = False Then
                                        'Calculate Tax
                                        Valrabex.AvataxLogic.Globals.VisualCalculationBubbleEvent = False
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If

                            End If
                        End If
                    End If

                ' After any successful data event on other form types, the cached "warning"
                ' decision is cleared. Errors, such as a missing data source, are ignored on
                ' purpose.
                Case Else
                    If Not BusinessObjectInfo.BeforeAction And BusinessObjectInfo.ActionSuccess Then
                        Try
                            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(BusinessObjectInfo.FormUID)
                            oForm.DataSources.UserDataSources.Item("warning").Value = ""
                        Catch ex As Exception
                        End Try

                    End If
            End Select

        Catch ex As Exception
            ' The status-bar message is tagged "Main_Events" even though it comes from
            ' FormDataEvent.
            Logger.Ex(ex, "", True)
            AvataxCommonBiz.SetStatusBarMessage(ex.Message, "error", "Main_Events", False, False)
        End Try

    End Sub

    ''' <summary>
    ''' Before the action, "91" records the form UID globally, item "1" can run CalculateTax, and
    ''' "btnValAdd" runs address validation. After the action, the custom buttons and item "6" on
    ''' form 65021 are handled. Reacting after the action lets SAP finish the click first.
    ''' </summary>
    Private Sub Event_ItemPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction Then
                Select Case pVal.ItemUID
                    Case "91"
                        GlobalObjects.gForm = FormUID
                    Case "1"
                        ' Inner events are skipped so that a programmatic press of item "1" does
                        ' not start another calculation. CalculateTax itself clicks item "1" on
                        ' form 65021.
                        If pVal.InnerEvent = False Then
                            Select Case pVal.FormTypeEx
                                Case "133", "139", "140", "141", "149", "179", "180", "181", "65300", "60090", "60091", "234234567"
                                    ' In EventSpecific mode, only type "65300" calculates on item
                                    ' "1"; in other modes, all twelve listed types do.
                                    If AvataxSettings.AvataxMode <> AvataxModeType.EventSpecific Or pVal.FormTypeEx = "65300" Then
                                        ' BubbleEvent is ByRef here, so a failed calculation in
                                        ' CalculateTax cancels the press of item "1".
                                        CalculateTax(FormUID, BubbleEvent)
                                    End If
                            End Select
                        End If
                    Case "btnValAdd"
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        AddressValidation.InvokeAvalaraVerifyAddress(oForm)
                End Select
            End If
            If Not pVal.BeforeAction Then
                Select Case pVal.ItemUID
                    Case "btnCalcTax"
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        ' Mirrors CalculateTax's mode choice: EventSpecific mode uses TaxBiz for
                        ' every type except "65300", and every other case uses VisualBiz. The
                        ' returned results are not checked here.
                        Select Case AvataxSettings.AvataxMode
                            Case AvataxModeType.EventSpecific
                                If pVal.FormTypeEx <> "65300" Then
                                    TaxBiz.CalculateForDocument(oForm, False, False)
                                Else
                                    VisualBiz.VisualFormTaxCalculateAndSet(oForm, False, False, False, False)
                                End If

                            Case Else
                                VisualBiz.VisualFormTaxCalculateAndSet(oForm, False, False, False, False)
                        End Select

                    Case "btnPrevTax"
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        VisualBiz.PreviewFormTaxCalculate(oForm, False, False)
                    Case "AisValAdd"
                        oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                        AddressValidation.InvokeAvalaraVerifyAddressAIS(oForm)
                    Case "6" 'After addition of vALUE 6 to recalculate tax if copy from purchase order and change the currency to non-ecb currency and after that if copy btn clicked
                        If HandleSAPB1.SBO_Application.Forms.Item(FormUID).TypeEx = "65021" Then
                            oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                            ' Only invoices with VATFirst "Y" and at least one installment are
                            ' recomputed. A non-numeric Installmnt makes Int32.Parse throw, which
                            ' is then logged by the outer Catch.
                            If oForm.DataSources.DBDataSources.Item("OINV").GetValue("VATFirst", 0) = "Y" And Int32.Parse(oForm.DataSources.DBDataSources.Item("OINV").GetValue("Installmnt", 0)) >= 1 Then
                                Call AvataxCommonBiz.calculateInstallments(oForm)
                            End If
                        End If
                End Select
            End If

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try

    End Sub

    ''' <summary>
    ''' Only the before-action load is handled, so each button set is added once per load. Address
    ''' forms "62", "134" and "13000000" get validation buttons unless they are hidden by setting.
    ''' Ten document types get tax buttons, and form 65021 may recompute installments.
    ''' </summary>
    Private Sub Event_FormLoad(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)


        Try
            If Not pVal.BeforeAction Then Exit Sub
            Dim oForm As SAPbouiCOM.Form
            Select Case pVal.FormTypeEx
                Case "62", "134"
                    If Not AvataxSettings.HideAddressValidationButtons Then AddValidateButton(FormUID)
                Case "13000000"
                    If Not AvataxSettings.HideAddressValidationButtons Then AddValidateButton(FormUID)
                Case "133", "139", "140", "149", "179", "180", "65300", "60090", "60091", "234234567"
                    AddTaxButtons(FormUID)
                Case "65021"
                    oForm = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                    ' Installments are recomputed only when item "5" is enabled and the form's
                    ' first DB source is OINV. This keeps 65021 forms over other tables from
                    ' reading OINV columns.
                    If oForm.Items.Item("5").Enabled = True Then
                        If oForm.DataSources.DBDataSources.Item(0).TableName = "OINV" Then
                            If oForm.DataSources.DBDataSources.Item("OINV").GetValue("VATFirst", 0) = "Y" AndAlso Int32.Parse(oForm.DataSources.DBDataSources.Item("OINV").GetValue("Installmnt", 0)) >= 1 Then
                                Call AvataxCommonBiz.calculateInstallments(oForm)
                            End If
                        End If
                    End If
            End Select

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' The document's "btnCalcTax" (left per U_cbleftof/U_cbleftdi, top like U_cbtopof plus U_cbtopdi) and, unless
    ''' U_hidePrevTax, "btnPrevTax" to its right.
    ''' </summary>
    Private Sub AddTaxButtons(ByVal pFormUID As String)
        ' The button shape is copied from item "1", and the width is fixed at 100.
        Dim vForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(pFormUID)
        Dim vAnchor As String = "2"
        Dim vOffset As Int32 = 6
        Try
            ' vAnchor and vOffset start as item "2" and 6 and are handed to
            ' GetButtonDisplayLocation with "calculate", which may replace them.
            AvataxCommonBiz.GetButtonDisplayLocation(vAnchor, vOffset, "calculate")
            Dim vTop As Int32 = vForm.Items.Item(AvataxSettings.CalcButtonTopItem).Top + AvataxSettings.CalcButtonTopDistance
            ' Each new button sits vOffset to the right of the previous anchor. For example, with
            ' anchor "2" at Left 300, Width 80 and offset 6, btnCalcTax gets Left 386, and
            ' btnPrevTax gets 386 + 100 + 6 = 492.
            For Each vUid In If(AvataxSettings.HidePreviewTaxButton, {"btnCalcTax"}, {"btnCalcTax", "btnPrevTax"})
                With vForm.Items.Add(vUid, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    .Left = vForm.Items.Item(vAnchor).Left + vForm.Items.Item(vAnchor).Width + vOffset
                    .Top = vTop : .Height = vForm.Items.Item("1").Height : .Width = 100
                    .Specific.Caption = If(vUid = "btnCalcTax", "Calculate Tax", "Preview Tax")
                End With
                ' The next button is chained to the one just added.
                vAnchor = vUid
            Next
        Catch ex As Exception
            ' A failure, such as a missing anchor item or a duplicate UID on reload, is logged.
            ' Buttons added before the failure stay on the form.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds "btnValAdd", and "AisValAdd" when UseAisAddress is on. Each form type has its own
    ''' anchor. "62" sits 7 right of item "2", level with item "1". "134" uses the configurable
    ''' "validate" anchor, one unit below item "1"'s top. "13000000" sits 7 right of "10000002",
    ''' level with "10000001".
    ''' </summary>
    Private Sub AddValidateButton(ByVal pFormUID As String)
        Dim vAnchorElement As String = "2"
        Dim vAnchorOffset As Int32 = 6

        Dim vForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(pFormUID)
        ' The form is frozen while items are added, and it is unfrozen after the Try block so a
        ' logged error still thaws it.
        vForm.Freeze(True)
        Try
            Dim vValidateButton As SAPbouiCOM.Button
            Dim vItemleft As Int32
            Dim vItemTop As Int32
            Dim vItemHeight As Int32
            Dim AnchorElement As String
            Select Case vForm.TypeEx
                Case "62"
                    AnchorElement = "2"
                    vItemleft = ((vForm.Items.Item(AnchorElement)).Left + (vForm.Items.Item(AnchorElement)).Width + 7)
                    vItemTop = (vForm.Items.Item("1")).Top
                    vItemHeight = (vForm.Items.Item("1")).Height
                Case "134"
                    AvataxCommonBiz.GetButtonDisplayLocation(vAnchorElement, vAnchorOffset, "validate")
                    vItemleft = (vForm.Items.Item(vAnchorElement).Left + (vForm.Items.Item(vAnchorElement)).Width + vAnchorOffset)
                    vItemTop = (vForm.Items.Item("1")).Top + 1
                    vItemHeight = (vForm.Items.Item("1")).Height
                Case "13000000"
                    AnchorElement = "10000002"
                    vItemleft = ((vForm.Items.Item(AnchorElement)).Left + (vForm.Items.Item(AnchorElement)).Width + 7)
                    vItemTop = (vForm.Items.Item("10000001")).Top
                    vItemHeight = (vForm.Items.Item("10000001")).Height
                Case Else
                    Return
            End Select


            With vForm.Items.Add("btnValAdd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                vValidateButton = .Specific
                .Left = vItemleft
                .Top = vItemTop
                .Height = vItemHeight
                .Width = 100
                vValidateButton.Caption = AvataxSettings.ValButtCaption
            End With
            If AvataxSettings.UseAisAddress Then
                With vForm.Items.Add("AisValAdd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    ' The AIS button sits 105 to the right, which is the 100 width plus a 5 gap.
                    ' For example, vItemleft 400 puts it at 505.
                    .Left = vItemleft + 105 : .Top = vItemTop : .Height = vItemHeight : .Width = 100
                    .Specific.Caption = "Address Info"
                End With
            End If

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try


        vForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Succeeds only for the ten document types when the lines matrix has at least one visible row.
    ''' When not called from a data event, a "133" form must also have DocStatus "O". The status and
    ''' empty-matrix failures call SetFailed with True. CalculateTax lets the event continue when
    ''' returnObject is True and cancels it otherwise.
    ''' </summary>
    Private Function CheckFormStatus(ByVal pForm As SAPbouiCOM.Form, ByVal IsFormDataEvent As Boolean) As Valrabex.Common.FunctionResult

        Dim result As New Valrabex.Common.FunctionResult

        Try
            Dim vMatrixUid As String
            Dim matrix As SAPbouiCOM.Matrix
            Select Case pForm.TypeEx
                Case "133", "139", "140", "149", "179", "180", "60090", "60091", "65300", "234234567"
                    ' The main table comes from SapFormGetMainDatatable. A DocType of "S" uses
                    ' matrix "39"; any other value uses "38".
                    If pForm.DataSources.DBDataSources.Item(Valrabex.AvataxLogic.Data.SapFormGetMainDatatable(pForm.TypeEx)).GetValue("DocType", 0).Trim() <> "S" Then
                        vMatrixUid = "38"
                    Else
                        vMatrixUid = "39"
                    End If
                Case Else
                    ' Unsupported types fail through SetSucceed(False), without a message.
                    result.SetSucceed(False)
                    Return result
            End Select


            matrix = pForm.Items.Item(vMatrixUid).Specific

            Dim vValidStatus As Boolean = True

            If Not IsFormDataEvent Then

                If pForm.TypeEx = "133" Then
                    If pForm.DataSources.DBDataSources.Item("OINV").GetValue("DocStatus", 0).Trim.ToUpper <> "O" Then
                        vValidStatus = False
                    End If
                Else
                    vValidStatus = True
                End If

                If vValidStatus = False Then
                    AvataxCommonBiz.SetStatusBarMessage("Document status not valid for calculation. Avatax calculation will be skipped", "warning", "CheckFormStatus", False, False)
                    result.SetFailed("", True)
                    Return result
                End If
            End If

            ' VisualRowCount counts only displayed rows, so a document whose matrix shows no rows
            ' is refused.
            If matrix.VisualRowCount < 1 Then
                AvataxCommonBiz.SetStatusBarMessage("Matrix has no lines.", "error", "CheckFormStatus", False, False)
                result.SetFailed("", True)
                Return result
            End If
            result.SetSucceed()
            Return result
        Catch ex As Exception
            result.SetFailed(ex)
            Logger.Ex(ex, "", True)
            Return result
        End Try
    End Function

    ''' <summary>
    ''' U_VALRABEX_ATCAL = "Y" on the master source means the document must be calculated. An empty
    ''' source counts as not calculated.
    ''' </summary>
    Private Function WasCalculated(ByVal pForm As SAPbouiCOM.Form) As Boolean
        ' Returns True only when the master source has at least one row and the flag is "Y"; it
        ' also shows a warning in that case. Errors are logged and count as not calculated. In
        ' CalculateTax, True skips the must-calculate prompt unless DisableReCalcAfterCalc is set.
        Dim vCalculatedFlag As String
        Try

            Dim vMasterDataSource As DBDataSource = AvataxCommonBiz.GetDataSource(pForm, "master")


            If vMasterDataSource.Size > 0 Then
                vCalculatedFlag = vMasterDataSource.GetValue("U_VALRABEX_ATCAL", 0)
            Else
                vCalculatedFlag = ""
            End If

            If vCalculatedFlag = "Y" Then
                AvataxCommonBiz.SetStatusBarMessage("Document has a previous calculation or is copied from a calculated document. Calculation is mandatory", "warning", "SapForms", True, False)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs only in add or update mode on ten document types. In order it gates on the
    ''' must-calculate decision, the AR down payment setting, form status and cancellation, then
    ''' calculates for the mode. For an uncancelled "133" with VATFirst installments, it then drives
    ''' the 65021 dialog. On failure it sets BubbleEvent False. Every outcome of CheckFormStatus or
    ''' the calculation sets Globals.VisualCalculationBubbleEvent.
    ''' </summary>
    Private Sub CalculateTax(ByVal FormUID As String, ByRef BubbleEvent As Boolean, Optional ByRef isCancelInvoice As Boolean = False)

        Try
            Dim result As Valrabex.Common.FunctionResult
            Dim vCurrentForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)

            If vCurrentForm.TypeEx.Length > 0 AndAlso vCurrentForm.TypeEx.Substring(0, 1) = "-" Then
                ' For example, a form with TypeEx "-133" and TypeCount 2 is replaced by
                ' GetFormByTypeAndCount(133, 2).
                vCurrentForm = HandleSAPB1.SBO_Application.Forms.GetFormByTypeAndCount(vCurrentForm.Type * -1, vCurrentForm.TypeCount)
            End If


            If vCurrentForm.Mode = BoFormMode.fm_UPDATE_MODE Or vCurrentForm.Mode = BoFormMode.fm_ADD_MODE Then
                If (vCurrentForm.TypeEx = "139" Or vCurrentForm.TypeEx = "149" Or vCurrentForm.TypeEx = "140" Or vCurrentForm.TypeEx = "180" Or vCurrentForm.TypeEx = "133" Or vCurrentForm.TypeEx = "179" Or vCurrentForm.TypeEx = "65300" Or vCurrentForm.TypeEx = "60090" Or vCurrentForm.TypeEx = "60091" Or vCurrentForm.TypeEx = "234234567") Then
                    ' OrElse means WasCalculated runs only when DisableReCalcAfterCalc is off. If
                    ' it then returns True, the condition is False and calculation proceeds
                    ' without consulting CheckMustCalculate. Otherwise, a "N" decision returns
                    ' without changing BubbleEvent.
                    If (DisableReCalcAfterCalc OrElse Not WasCalculated(HandleSAPB1.SBO_Application.Forms.Item(FormUID))) AndAlso CheckMustCalculate(FormUID, vCurrentForm.TypeEx) = False Then
                        Return
                    End If
                    ' AR down payments are skipped with a warning when CalcInARDPenabled is off.
                    ' The ?. operator means no message appears if SBOApplication is Nothing.
                    If vCurrentForm.TypeEx = "65300" And CalcInARDPenabled = False Then
                        Globals.SBOApplication?.StatusBar.SetText("Calculation disabled for AR Down Payments", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning)
                        Return
                    End If
                    ' False means a "133" form must still be open ("O").
                    result = CheckFormStatus(vCurrentForm, False)
                    If result.succeed = False Then
                        If result.returnObject = True Then
                            'Document status not valid - skipping calculation
                            Valrabex.AvataxLogic.Globals.VisualCalculationBubbleEvent = True
                            Exit Sub
                        Else
                            BubbleEvent = False
                            Valrabex.AvataxLogic.Globals.VisualCalculationBubbleEvent = False
                            Exit Sub
                        End If
                    End If

                    Try

                        ' Only "133" reads Canceled here. Other types keep the value passed in,
                        ' which is False unless the caller set it.
                        If (vCurrentForm.TypeEx = "133") Then
                            If vCurrentForm.DataSources.DBDataSources.Item("OINV").GetValue("Canceled", 0) = "C" Then
                                isCancelInvoice = True
                            Else
                                isCancelInvoice = False
                            End If
                        End If

                    Catch ex As Exception
                        Logger.Ex(ex, "", True)
                    End Try

                    Select Case AvataxMode
                        Case AvataxModeType.EventSpecific
                            If vCurrentForm.TypeEx <> "65300" Then
                                result = TaxBiz.CalculateForDocument(vCurrentForm, False, False)
                            Else
                                result = VisualBiz.VisualFormTaxCalculateAndSet(vCurrentForm, False, isCancelInvoice, False, False)
                            End If
                        Case Else
                            result = VisualBiz.VisualFormTaxCalculateAndSet(vCurrentForm, False, isCancelInvoice, False, False)
                    End Select
                    If Not result.succeed Then
                        BubbleEvent = False
                        Valrabex.AvataxLogic.Globals.VisualCalculationBubbleEvent = False
                        Exit Sub
                    End If
                    ' Success marks the global flag True, and the status-skip branch does the
                    ' same.
                    Valrabex.AvataxLogic.Globals.VisualCalculationBubbleEvent = True
                    If (isCancelInvoice = False And ((vCurrentForm.TypeEx) = "133")) Then
                        If vCurrentForm.DataSources.DBDataSources.Item("OINV").GetValue("VATFirst", 0) = "Y" And Int32.Parse(vCurrentForm.DataSources.DBDataSources.Item("OINV").GetValue("Installmnt", 0)) >= 1 Then
                            ' These two clicks are expected to open form 65021, which becomes the
                            ' active form read on the next line.
                            vCurrentForm.Items.Item("138").Click()
                            vCurrentForm.Items.Item("171").Click()
                            vCurrentForm = HandleSAPB1.SBO_Application.Forms.ActiveForm
                            ' The active form is expected to be type 65021 after the two clicks.
                            ' Item "1" is pressed until the active form is no longer 65021: once to
                            ' keep its changes, once to close it. A form still open after that (a
                            ' message kept it) stops the add.
                            Dim clicks As Integer = 0
                            ' For example, if the first click leaves 65021 active, clicks is 1 and
                            ' the loop clicks again. After the second click the loop always stops,
                            ' so item "1" is pressed at most twice.
                            Do
                                vCurrentForm.Items.Item("1").Click()
                                clicks += 1
                                'Untill the form receives cancel button
                            Loop While HandleSAPB1.SBO_Application.Forms.ActiveForm.TypeEx = "65021" AndAlso clicks < 2
                            ' The document add is cancelled when form 65021 is still active after
                            ' the clicks.
                            If HandleSAPB1.SBO_Application.Forms.ActiveForm.TypeEx = "65021" Then
                                BubbleEvent = False
                                Exit Sub
                            End If
                            vCurrentForm = HandleSAPB1.SBO_Application.Forms.ActiveForm
                            ' A negative active type is mapped to its positive counterpart before
                            ' item "112" is clicked. A non-numeric TypeEx makes Int32.Parse throw,
                            ' and the exception is logged below without changing BubbleEvent.
                            If Int32.Parse(vCurrentForm.TypeEx) < 0 Then
                                HandleSAPB1.SBO_Application.Forms.GetFormByTypeAndCount(vCurrentForm.Type * -1, vCurrentForm.TypeCount).Items.Item("112").Click()
                            Else
                                vCurrentForm.Items.Item("112").Click()
                            End If
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            ' Unexpected errors are only logged, so BubbleEvent keeps whatever value was set
            ' before the error.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
