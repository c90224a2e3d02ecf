' Handles the events and checks behind a document generation wizard form, working through the
' form's header data table "dt", whose row 0 holds the user's choices. Choose-from-list and link
' events write into that table and into the grids' link columns. The validation functions read it
' before the wizard goes on: target document, dates and series first; then consolidation field
' names; then which base document types may be picked; and last, whether any base document row is
' selected. Each function reports a failure on the status bar and returns False rather than
' throwing, after logging any exception through Logger.Ex.
Option Compare Text
Option Explicit On

Imports System.Text
Imports valrabex.Common
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Microsoft.Win32


Partial Public Class frmAvataxDocGenWiz

    ''' <summary>
    ''' Acts only after the action. It copies every selected row into "dtBP" so the whole selection
    ''' is kept, while the header "bp" cell gets just a display label.
    ''' </summary>
    Private Sub Event_ChooseFromList(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                Dim objForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item(FormUID)
                Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                oCFLEvento = pVal
                Dim sCFL_ID As String
                sCFL_ID = oCFLEvento.ChooseFromListUID
                Dim oCFL As SAPbouiCOM.ChooseFromList
                oCFL = objForm.ChooseFromLists.Item(sCFL_ID)
                Dim oDT As SAPbouiCOM.DataTable
                oDT = oCFLEvento.SelectedObjects
                ' Stops before touching any data table or the form mode when no selection table
                ' arrives.
                If oDT Is Nothing Then Exit Sub
                If sCFL_ID = "CFL_BP" Then
                    objForm.DataSources.DataTables.Item("dtBP").CopyFrom(oDT)
                    ' Two or more picked partners show "Multiple selection", and one shows its
                    ' CardName. A table with zero rows leaves the old "bp" text in place.
                    If oDT.Rows.Count > 1 Then
                        objForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, "Multiple selection")
                    ElseIf oDT.Rows.Count = 1 Then
                        objForm.DataSources.DataTables.Item("dt").SetValue("bp", 0, oDT.GetValue("CardName", 0))
                    End If
                End If
                ' Runs for any choose-from-list on the form, not only CFL_BP, so picking from any
                ' list makes the form count as changed.
                If objForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then objForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE

            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before the action so the link column's object type is already set when the client opens
    ''' the linked record. The type is chosen per clicked row, because one grid can hold documents
    ''' of several kinds.
    ''' </summary>
    Private Sub Event_MatrixLinkPressed(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.ItemUID
                Case "gridSel", "gridGen"
                    If pVal.BeforeAction = True Then
                        Dim oGrid As SAPbouiCOM.Grid = HandleSAPB1.SBO_Application.Forms.Item(FormUID).Items.Item(pVal.ItemUID).Specific
                        Dim docNumCol As SAPbouiCOM.EditTextColumn = oGrid.Columns.Item("Doc")
                        ' GetDataTableRowIndex turns the visible grid row into its data table row,
                        ' so sorting or grouping in the grid still reads the clicked document's
                        ' "Document" value.
                        Select Case oGrid.DataTable.GetValue("Document", oGrid.GetDataTableRowIndex(pVal.Row)).ToString.ToLower
                            Case "a/r invoice"
                                docNumCol.LinkedObjectType = "13"
                            Case "delivery"
                                docNumCol.LinkedObjectType = "15"
                            Case "return"
                                docNumCol.LinkedObjectType = "16"
                            Case "sales order"
                                docNumCol.LinkedObjectType = "17"
                            Case "quotation"
                                docNumCol.LinkedObjectType = "23"
                            ' Any name not listed above, including an empty one, gets the type
                            ' "112".
                            Case Else
                                docNumCol.LinkedObjectType = "112"
                        End Select
                    End If
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, so only one message shows. For
    ''' example, a missing target type hides a bad posting date until the type is chosen. An
    ''' exception is logged and also yields False.
    ''' </summary>
    Private Function ValidateTargetDocParams() As Boolean
        Try
            Dim objForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            Dim oDTfHeader As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")
            If oDTfHeader.GetValue("tardoc", 0) = "" Then
                AvataxCommonBiz.SetStatusBarMessage("Select the target document type.", "Error", "ValidateTargetDocParams", False, False)
                Return False
            End If
            ' IsDate accepts either a date value or a string that parses as a date. An empty cell
            ' fails.
            If Not IsDate(oDTfHeader.GetValue("postdate", 0)) Then
                AvataxCommonBiz.SetStatusBarMessage("Invalid posting Date.", "Error", "ValidateTargetDocParams", False, False)
                Return False
            End If
            If Not IsDate(oDTfHeader.GetValue("docdate", 0)) Then
                AvataxCommonBiz.SetStatusBarMessage("Invalid document Date.", "Error", "ValidateTargetDocParams", False, False)
                Return False
            End If
            ' Only emptiness is tested here. The series value is not matched against the target
            ' document type.
            If oDTfHeader.GetValue("series", 0) = "" Then
                AvataxCommonBiz.SetStatusBarMessage("Selected document series Is invalid.", "Error", "ValidateTargetDocParams", False, False)
                Return False
            End If
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the four consolidation choices from the header, then checks that each named field
    ''' exists. Returns False when a lookup finds no row or fails.
    ''' </summary>
    Private Function ValidateConsolidationFields() As Boolean

        Dim fldnamecby1 As String = ""
        Dim fldnamecby2 As String = ""
        Dim fldnamecby3 As String = ""
        Dim fldnamecby4 As String = ""
        Dim msg As String = "Error On Aditional Consolidation Field Value: "
        Dim hasErr As Boolean = False
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
        Dim oDTfHeader As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")
        ' The keys are the same value names the Finally block reads back from the registry.
        Dim dict As New Dictionary(Of String, Object)
        Try
            dict.Add("ConsBy1", oDTfHeader.GetValue("consby1", 0))
            dict.Add("ConsBy2", oDTfHeader.GetValue("consby2", 0))
            dict.Add("ConsBy3", oDTfHeader.GetValue("consby3", 0))
            dict.Add("ConsBy4", oDTfHeader.GetValue("consby4", 0))

            Dim consbp As String = oDTfHeader.GetValue("consbp", 0)

            ' The dictionary goes to GlobalFunctions.WinRegWrite. The checks below read from the
            ' registry key, not from this dictionary.
            GlobalFunctions.WinRegWrite(dict)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            ' Finally runs even when reading the header or writing failed. In that case the key's
            ' values from an earlier save are checked instead.
            Dim regKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Rentevio\Avatax", True)
            fldnamecby1 = regKey.GetValue("ConsBy1", "")
            fldnamecby2 = regKey.GetValue("ConsBy2", "")
            fldnamecby3 = regKey.GetValue("ConsBy3", "")
            fldnamecby4 = regKey.GetValue("ConsBy4", "")

            ' Each stored value is passed with its header column ID and the form to GetFieldName,
            ' and that result replaces the raw value read just above. It is the name that is
            ' checked and reported.
            fldnamecby1 = GetFieldName(regKey.GetValue("ConsBy1", ""), "consby1", oForm)
            fldnamecby2 = GetFieldName(regKey.GetValue("ConsBy2", ""), "consby2", oForm)
            fldnamecby3 = GetFieldName(regKey.GetValue("ConsBy3", ""), "consby3", oForm)
            fldnamecby4 = GetFieldName(regKey.GetValue("ConsBy4", ""), "consby4", oForm)
        End Try

        ' Single quotes are doubled so that a quote inside a field name stays inside a SQL string
        ' literal. For example, a name like Cust'Ref becomes Cust''Ref.
        Dim sqlValExistBy1 As String = String.Format(GlobalObjects.DbRes.GetString("ValidateMarketingFieldExists"), Replace(fldnamecby1, "'", "''"))
        Dim sqlValExistBy2 As String = String.Format(GlobalObjects.DbRes.GetString("ValidateMarketingFieldExists"), Replace(fldnamecby2, "'", "''"))
        Dim sqlValExistBy3 As String = String.Format(GlobalObjects.DbRes.GetString("ValidateMarketingFieldExists"), Replace(fldnamecby3, "'", "''"))
        Dim sqlValExistBy4 As String = String.Format(GlobalObjects.DbRes.GetString("ValidateMarketingFieldExists"), Replace(fldnamecby4, "'", "''"))

        ' An empty field name skips its check. A query that returns no rows or fails sets hasErr.
        If fldnamecby1 <> "" Then
            Try
                Dim oRecordset As SAPbobsCOM.Recordset = DirectCast(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oRecordset.DoQuery(sqlValExistBy1)

                If oRecordset.RecordCount = 0 Then
                    hasErr = True
                    ' Names are appended one after another with no separator. Two missing fields A
                    ' and B give "...Value: 'A''B'".
                    msg += "'" + fldnamecby1 + "'"
                End If

            Catch ex As Exception
                hasErr = True
                ' On a failed query the name is appended without quotes. Blocks 1 to 3 do not log
                ' the exception.
                msg += fldnamecby1
            End Try
        End If

        If fldnamecby2 <> "" Then
            Try
                Dim oRecordset As SAPbobsCOM.Recordset = DirectCast(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oRecordset.DoQuery(sqlValExistBy2)

                If oRecordset.RecordCount = 0 Then
                    hasErr = True
                    msg += "'" + fldnamecby2 + "'"
                End If

            Catch ex As Exception
                hasErr = True
                msg += fldnamecby2
            End Try
        End If

        If fldnamecby3 <> "" Then
            Try
                Dim oRecordset As SAPbobsCOM.Recordset = DirectCast(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oRecordset.DoQuery(sqlValExistBy3)

                If oRecordset.RecordCount = 0 Then
                    hasErr = True
                    msg += "'" + fldnamecby3 + "'"
                End If

            Catch ex As Exception
                hasErr = True
                msg += fldnamecby3
            End Try
        End If


        If fldnamecby4 <> "" Then
            Try
                Dim oRecordset As SAPbobsCOM.Recordset = DirectCast(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oRecordset.DoQuery(sqlValExistBy4)

                If oRecordset.RecordCount = 0 Then
                    hasErr = True
                    msg += "'" + fldnamecby4 + "'"
                End If

            Catch ex As Exception
                Logger.Ex(ex, "", True)
                hasErr = True
                msg += fldnamecby4
            End Try
        End If

        ' All failing names from the four checks go out in one status bar message.
        If hasErr Then
            AvataxCommonBiz.SetStatusBarMessage(msg, "error", "validateconsolidationfiedls", False, False)
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Sets which base document checkboxes the user may tick for the chosen target type. Each
    ''' disabled box is also set to "N" in the header, so a tick left from an earlier target cannot
    ''' carry over into the base document search.
    ''' </summary>
    Private Function PrepareBaseDocDisplay() As Boolean
        Try
            Dim objForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            Dim oDTfHeader As SAPbouiCOM.DataTable = objForm.DataSources.DataTables.Item("dt")
            ' Option Compare Text makes this match case-insensitive. An empty or unknown target
            ' changes no checkbox, and the function still returns True.
            Select Case oDTfHeader.GetValue("tardoc", 0)
                Case "Sales Order"
                    objForm.Items.Item("chkSQ").Enabled = True
                    objForm.Items.Item("chkSO").Enabled = False
                    oDTfHeader.SetValue("chkSO", 0, "N")
                    objForm.Items.Item("chkDLV").Enabled = False
                    oDTfHeader.SetValue("chkDLV", 0, "N")
                    objForm.Items.Item("chkRET").Enabled = False
                    oDTfHeader.SetValue("chkRET", 0, "N")
                    objForm.Items.Item("chkARI").Enabled = False
                    oDTfHeader.SetValue("chkARI", 0, "N")
                ' For Delivery, chkRET is neither enabled, disabled nor cleared, so it keeps its
                ' previous state.
                Case "Delivery"
                    objForm.Items.Item("chkSO").Enabled = True
                    objForm.Items.Item("chkSQ").Enabled = True
                    objForm.Items.Item("chkDLV").Enabled = False
                    oDTfHeader.SetValue("chkDLV", 0, "N")
                    objForm.Items.Item("chkARI").Enabled = False
                    oDTfHeader.SetValue("chkARI", 0, "N")
                ' For Return, deliveries and A/R invoices can be bases, and chkARI is enabled with
                ' its current value kept.
                Case "Return"
                    objForm.Items.Item("chkDLV").Enabled = True
                    objForm.Items.Item("chkSO").Enabled = False
                    oDTfHeader.SetValue("chkSO", 0, "N")
                    objForm.Items.Item("chkSQ").Enabled = False
                    oDTfHeader.SetValue("chkSQ", 0, "N")
                    objForm.Items.Item("chkRET").Enabled = False
                    oDTfHeader.SetValue("chkRET", 0, "N")
                    objForm.Items.Item("chkARI").Enabled = True
                ' For A/R Invoice, quotations, orders and deliveries are allowed, and returns and
                ' invoices are cleared.
                Case "A/R Invoice"
                    objForm.Items.Item("chkSQ").Enabled = True
                    objForm.Items.Item("chkSO").Enabled = True
                    objForm.Items.Item("chkDLV").Enabled = True
                    objForm.Items.Item("chkRET").Enabled = False
                    objForm.Items.Item("chkARI").Enabled = False
                    oDTfHeader.SetValue("chkRET", 0, "N")
                    oDTfHeader.SetValue("chkARI", 0, "N")
                ' For A/R Credit Memo, only returns and invoices stay available.
                Case "A/R Credit Memo"
                    objForm.Items.Item("chkSQ").Enabled = False
                    oDTfHeader.SetValue("chkSQ", 0, "N")
                    objForm.Items.Item("chkSO").Enabled = False
                    oDTfHeader.SetValue("chkSO", 0, "N")
                    objForm.Items.Item("chkDLV").Enabled = False
                    oDTfHeader.SetValue("chkDLV", 0, "N")
                    objForm.Items.Item("chkRET").Enabled = True
                    objForm.Items.Item("chkARI").Enabled = True
            End Select
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the selection grid's data table and returns True at the first row whose "Sel" is "Y".
    ''' An empty table, or one with no ticked row, falls through to the error. This message goes
    ''' straight to the status bar as a short error instead of through
    ''' AvataxCommonBiz.SetStatusBarMessage.
    ''' </summary>
    Private Function ValidateBaseDocParams() As Boolean
        Try
            Dim oDT As SAPbouiCOM.DataTable = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW").DataSources.DataTables.Item("dtgridSel")
            For i = 0 To oDT.Rows.Count - 1
                ' Under Option Compare Text a lowercase "y" would also count as selected.
                If oDT.GetValue("Sel", i) = "Y" Then
                    Return True
                End If
            Next
            HandleSAPB1.SBO_Application.StatusBar.SetText("Select base documents", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return False
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return False
        End Try
    End Function

End Class
