' Client stand-in (UI API): what the user does on a form (the typed commands and Item.Click) and the events the
' client raises for it, in the client's order: the before event (the add-on may set BubbleEvent = False and so
' stop the action), the action, the after event.
Imports System.Globalization

Namespace SAPbouiCOM

    Friend NotInheritable Class UserActions

        Friend Shared Function NewItemEvent(f As Form, t As BoEventTypes, before As Boolean, Optional itemUid As String = "", Optional colUid As String = "", Optional row As Integer = -1) As ItemEvent
            Dim e = f.NewEvent(t, before, itemUid)
            e.ColUID = colUid
            e.Row = row
            Return e
        End Function

        ''' <summary>Raises the before event; unless the add-on cancels it, runs the action and raises the after
        ''' event (not when the action closed the form). Returns False when cancelled.</summary>
        Friend Shared Function Around(f As Form, t As BoEventTypes, itemUid As String, action As Action, Optional colUid As String = "", Optional row As Integer = -1, Optional charPressed As Integer = 0) As Boolean
            Dim before = NewItemEvent(f, t, True, itemUid, colUid, row)
            before.CharPressed = charPressed
            If Not f.App.RaiseItemEvent(before) Then
                Console.WriteLine("{0} {1}: cancelled by the add-on (BubbleEvent = False)", t, itemUid)
                Return False
            End If
            If action IsNot Nothing Then action()
            If Not f.IsOpen Then Return True
            Dim after = NewItemEvent(f, t, False, itemUid, colUid, row)
            after.CharPressed = charPressed
            f.App.RaiseItemEvent(after)
            Return True
        End Function

        ''' <summary>The user can reach the item: shown (visible, on the pane) and enabled. Its form becomes the
        ''' active one.</summary>
        Friend Shared Sub CheckReachable(it As Item)
            If Not it.Shown Then Throw New InvalidOperationException("item " & it.UniqueID & " is not shown (hidden or on another pane)")
            If Not it.Enabled Then Throw New InvalidOperationException("item " & it.UniqueID & " is disabled")
            it.Form.Select()
        End Sub

        ''' <summary>A press (et_ITEM_PRESSED around the item's action): "1" saves / closes (PressOk), "2" closes, a folder is
        ''' selected, a check box toggles, an option button is chosen; other items only raise the events.</summary>
        Friend Shared Sub Press(it As Item)
            CheckReachable(it)
            Dim f = it.Form
            If it.UniqueID = "1" AndAlso it.Type = BoFormItemTypes.it_BUTTON Then
                PressOk(f)
                Return
            End If
            If it.UniqueID = "2" AndAlso it.Type = BoFormItemTypes.it_BUTTON Then
                If Around(f, BoEventTypes.et_ITEM_PRESSED, "2", Nothing) AndAlso f.IsOpen Then f.Close()
                Return
            End If
            Dim action As Action = Nothing
            Select Case it.Type
                Case BoFormItemTypes.it_FOLDER : action = Sub() CType(it.Specific, Folder).Select()
                Case BoFormItemTypes.it_CHECK_BOX : action = Sub() CType(it.Specific, CheckBox).Checked = Not CType(it.Specific, CheckBox).Checked
                Case BoFormItemTypes.it_OPTION_BUTTON : action = Sub() CType(it.Specific, OptionBtn).Selected = True
            End Select
            If action Is Nothing Then action = ClientDocuments.ItemAction(it)
            Around(f, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, action)
        End Sub

        ''' <summary>"1": in OK mode it closes the form (after the item-pressed events). In Update/Add mode: item
        ''' pressed before; for a form of an object (UDO or client object) the matrices are flushed, then
        ''' FORM_DATA_UPDATE/ADD before, the save (ClientForms.Save), FORM_DATA_UPDATE/ADD after (ActionSuccess,
        ''' ObjectKey); item pressed after (ActionSuccess); a successful save sets OK mode.</summary>
        Friend Shared Sub PressOk(f As Form)
            If f.Mode = BoFormMode.fm_OK_MODE Then
                If Around(f, BoEventTypes.et_ITEM_PRESSED, "1", Nothing) AndAlso f.IsOpen Then f.Close()
                Return
            End If
            Dim adding = f.Mode = BoFormMode.fm_ADD_MODE
            If Not f.App.RaiseItemEvent(NewItemEvent(f, BoEventTypes.et_ITEM_PRESSED, True, "1")) Then
                Console.WriteLine("press 1: cancelled by the add-on (BubbleEvent = False)")
                Return
            End If
            Dim ok = True
            If f.ObjectType <> "" Then
                For Each m In f.Items.All.Where(Function(x) x.Type = BoFormItemTypes.it_MATRIX)
                    CType(m.Specific, Matrix).FlushToDataSource()
                Next
                Dim t = If(adding, BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE)
                If Not f.App.RaiseFormDataEvent(ClientForms.DataInfo(f, t, True, "", False)) Then
                    Console.WriteLine("{0}: cancelled by the add-on (BubbleEvent = False)", t)
                    ok = False
                Else
                    Dim key = ""
                    Try
                        key = ClientForms.Save(f, adding)
                    Catch ex As NotImplementedException
                        Throw
                    Catch ex As Exception
                        ok = False
                        f.App.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                    End Try
                    If ok Then Console.WriteLine("{0}: saved {1} {2}", f.UniqueID, f.ObjectType, key)
                    f.App.RaiseFormDataEvent(ClientForms.DataInfo(f, t, False, key, ok))
                End If
            End If
            If Not f.IsOpen Then Return
            Dim after = NewItemEvent(f, BoEventTypes.et_ITEM_PRESSED, False, "1")
            after.ActionSuccess = ok
            f.App.RaiseItemEvent(after)
            If ok AndAlso f.IsOpen Then f.Mode = BoFormMode.fm_OK_MODE
        End Sub

        ''' <summary>Types a value into an edit text: the value, then et_VALIDATE before/after.</summary>
        Friend Shared Sub SetValue(it As Item, value As String)
            CheckReachable(it)
            Dim e = TryCast(it.Specific, EditText)
            If e Is Nothing Then Throw New InvalidOperationException("item " & it.UniqueID & " is a " & it.Type.ToString() & ": set takes edit texts (select: combos, check: check boxes and option buttons)")
            e.Value = value
            Around(it.Form, BoEventTypes.et_VALIDATE, it.UniqueID, Nothing)
        End Sub

        ''' <summary>Chooses a combo value (et_COMBO_SELECT before/after around it), or selects grid rows.</summary>
        Friend Shared Sub SelectValue(it As Item, value As String)
            CheckReachable(it)
            If TypeOf it.Specific Is Grid Then
                SelectRows(it, value)
                Return
            End If
            Dim c = TryCast(it.Specific, ComboBox)
            If c Is Nothing Then Throw New InvalidOperationException("item " & it.UniqueID & " is no combo box or grid")
            c.ValidValues.Find(value, BoSearchKey.psk_ByValue)
            Around(it.Form, BoEventTypes.et_COMBO_SELECT, it.UniqueID, Sub() c.Select(value, BoSearchKey.psk_ByValue))
        End Sub

        ''' <summary>Clicks the row headers of grid rows (0-based, comma separated): et_ITEM_PRESSED with ColUID
        ''' "RowsHeader" around each (ms_Single keeps one row selected, ms_Auto adds rows).</summary>
        Private Shared Sub SelectRows(it As Item, rows As String)
            Dim g = CType(it.Specific, Grid)
            g.Rows.SelectedRows.Clear()
            For Each part In rows.Split(","c)
                Dim r = Integer.Parse(part.Trim(), CultureInfo.InvariantCulture)
                If r < 0 OrElse r >= g.Rows.Count Then Throw New ArgumentException("grid " & it.UniqueID & " has no row " & r)
                Around(it.Form, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, Sub()
                                                                              If g.SelectionMode = BoMatrixSelect.ms_Single Then g.Rows.SelectedRows.Clear()
                                                                              g.Rows.SelectedRows.Add(r)
                                                                          End Sub, "RowsHeader", r)
            Next
        End Sub

        ''' <summary>Ticks/unticks a check box or chooses an option button (a press).</summary>
        Friend Shared Sub Check(it As Item)
            If it.Type <> BoFormItemTypes.it_CHECK_BOX AndAlso it.Type <> BoFormItemTypes.it_OPTION_BUTTON Then Throw New InvalidOperationException("item " & it.UniqueID & " is no check box or option button")
            Press(it)
        End Sub

        ''' <summary>Sets a matrix cell (row 1-based) or grid cell (row 0-based, as shown), then raises what the
        ''' column's kind raises: et_VALIDATE (edit), et_COMBO_SELECT (combo), et_ITEM_PRESSED (check box).</summary>
        Friend Shared Sub SetCell(it As Item, column As String, row As Integer, value As String)
            CheckReachable(it)
            Dim kind = BoEventTypes.et_VALIDATE
            If TypeOf it.Specific Is Matrix Then
                Dim col = CType(it.Specific, Matrix).Columns.Item(column)
                If Not col.Editable OrElse Not col.Visible Then Throw New InvalidOperationException("column " & column & " is not editable")
                Dim sp = col.Cells.Item(row).Specific
                If TypeOf sp Is CheckBox Then
                    If value <> col.ValOn AndAlso value <> col.ValOff Then Throw New ArgumentException("check-box column " & column & " takes " & col.ValOn & " or " & col.ValOff)
                    kind = BoEventTypes.et_ITEM_PRESSED
                ElseIf TypeOf sp Is ComboBox Then
                    CType(sp, ComboBox).ValidValues.Find(value, BoSearchKey.psk_ByValue)
                    kind = BoEventTypes.et_COMBO_SELECT
                End If
                If kind = BoEventTypes.et_VALIDATE Then
                    CType(sp, ItemSpecific).BoundValue = value
                    Around(it.Form, kind, it.UniqueID, Nothing, column, row)
                Else
                    Around(it.Form, kind, it.UniqueID, Sub() CType(sp, ItemSpecific).BoundValue = value, column, row)
                End If
            ElseIf TypeOf it.Specific Is Grid Then
                Dim g = CType(it.Specific, Grid)
                Dim col = g.Columns.Item(column)
                If Not col.Editable OrElse Not col.Visible Then Throw New InvalidOperationException("column " & column & " is not editable")
                If row < 0 OrElse row >= g.Rows.Count Then Throw New ArgumentException("grid " & it.UniqueID & " has no row " & row)
                Dim write As Action = Sub()
                                          g.DataTable.SetValue(column, g.GetDataTableRowIndex(row), value)
                                          g.Changed()
                                      End Sub
                If col.Type = BoGridColumnType.gct_CheckBox Then
                    Around(it.Form, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, write, column, row)
                Else
                    write()
                    Around(it.Form, BoEventTypes.et_VALIDATE, it.UniqueID, Nothing, column, row)
                End If
            Else
                Throw New InvalidOperationException("item " & it.UniqueID & " is no matrix or grid")
            End If
        End Sub

        ''' <summary>Chooses rows from the item's (or the matrix column's) choose-from-list: et_CHOOSE_FROM_LIST
        ''' before, then after with SelectedObjects = the rows of the list's object whose key is one of the keys
        ''' (in the order given). The add-on sets the values it takes from them.</summary>
        Friend Shared Sub Choose(it As Item, column As String, row As Integer, keys As String)
            CheckReachable(it)
            Dim f = it.Form
            Dim cflUid As String
            If column <> "" Then
                cflUid = CType(it.Specific, Matrix).Columns.Item(column).ChooseFromListUID
            Else
                Dim e = TryCast(it.Specific, EditText)
                cflUid = If(e Is Nothing, "", e.ChooseFromListUID)
            End If
            If cflUid = "" Then Throw New InvalidOperationException("item " & it.UniqueID & If(column = "", "", " column " & column) & " has no choose-from-list")
            Dim cfl = f.ChooseFromLists.Item(cflUid)
            Dim list = keys.Split(","c).Select(Function(k) k.Trim()).Where(Function(k) k <> "").ToList()
            If list.Count = 0 Then Throw New ArgumentException("no key given")
            If list.Count > 1 AndAlso Not cfl.MultiSelection Then Throw New ArgumentException("choose-from-list " & cflUid & " takes one row")
            Dim selected = SelectedObjects(cfl.ObjectType, list)
            Dim before = NewItemEvent(f, BoEventTypes.et_CHOOSE_FROM_LIST, True, it.UniqueID, column, row)
            before.ChooseFromListUID = cflUid
            If Not f.App.RaiseItemEvent(before) Then
                Console.WriteLine("choose-from-list {0}: cancelled by the add-on (BubbleEvent = False)", cflUid)
                Return
            End If
            Dim after = NewItemEvent(f, BoEventTypes.et_CHOOSE_FROM_LIST, False, it.UniqueID, column, row)
            after.ChooseFromListUID = cflUid
            after.SelectedObjects = selected
            f.App.RaiseItemEvent(after)
            Console.WriteLine("choose-from-list {0}: {1} row(s) of object {2}", cflUid, selected.Rows.Count, cfl.ObjectType)
        End Sub

        ''' <summary>The rows of an object's table whose key is one of the keys, in their order (all columns of
        ''' the table, in its column order); a key without a row is refused.</summary>
        Friend Shared Function SelectedObjects(objectType As String, keys As List(Of String)) As DataTable
            Dim tk = ClientForms.ObjectTable(objectType)
            If tk Is Nothing Then Throw New NotImplementedException("choose-from-list: object type " & objectType & " is not in ClientForms.ObjectTables")
            Dim result As System.Data.DataTable = Nothing
            For Each k In keys
                Dim t = SAPbobsCOM.StandInDb.Query("SELECT * FROM " & SAPbobsCOM.StandInDb.Q(tk(0)) & " WHERE CAST(" & SAPbobsCOM.StandInDb.Q(tk(1)) & " AS TEXT) = @p0", k)
                If t.Rows.Count = 0 Then Throw New ArgumentException(tk(0) & " has no " & tk(1) & " " & k)
                If result Is Nothing Then result = t.Clone()
                result.ImportRow(t.Rows(0))
            Next
            Dim dt As New DataTable("SelectedObjects")
            dt.Fill(result)
            Return dt
        End Function

        ''' <summary>The link arrow of a matrix or grid cell: et_MATRIX_LINK_PRESSED before/after; then the client
        ''' opens the linked record when client-forms.xml holds a form of the column's object type.</summary>
        Friend Shared Sub Link(it As Item, column As String, row As Integer)
            CheckReachable(it)
            If TypeOf it.Specific Is Grid AndAlso (row < 0 OrElse row >= CType(it.Specific, Grid).Rows.Count) Then Throw New ArgumentException("grid " & it.UniqueID & " has no row " & row)
            If Not TypeOf it.Specific Is Matrix AndAlso Not TypeOf it.Specific Is Grid Then Throw New InvalidOperationException("item " & it.UniqueID & " is no matrix or grid")
            ' The column's object type is read after the before event (the add-on may set it there).
            Dim objectType = "", key = ""
            Dim read As Action = Sub()
                                     If TypeOf it.Specific Is Matrix Then
                                         Dim col = CType(it.Specific, Matrix).Columns.Item(column)
                                         objectType = col.LinkedObjectType
                                         key = col.Cells.Item(row).Value
                                     Else
                                         Dim g = CType(it.Specific, Grid)
                                         objectType = CType(g.Columns.Item(column), EditTextColumn).LinkedObjectType
                                         key = DataTable.AsText(g.DataTable.GetValue(column, g.GetDataTableRowIndex(row)))
                                     End If
                                 End Sub
            If Not Around(it.Form, BoEventTypes.et_MATRIX_LINK_PRESSED, it.UniqueID, read, column, row) Then Return
            Dim def = ClientForms.Definitions().Values.FirstOrDefault(Function(d) objectType <> "" AndAlso d.GetAttribute("ObjectType") = objectType)
            If def Is Nothing Then
                Console.WriteLine("link arrow {0} {1} row {2}: object {3} key {4} (no client form of that object to open)", it.UniqueID, column, row, objectType, key)
            Else
                Dim opened = ClientForms.Open(it.Form.App, def.GetAttribute("FormType"), key)
                If opened IsNot Nothing Then Console.WriteLine("opened {0} (type {1}) with key {2}", opened.UniqueID, opened.TypeEx, key)
            End If
        End Sub

        ''' <summary>The Enter key in an item: et_KEY_DOWN with CharPressed 13, before/after.</summary>
        Friend Shared Sub Enter(it As Item)
            CheckReachable(it)
            Around(it.Form, BoEventTypes.et_KEY_DOWN, it.UniqueID, Nothing, charPressed:=13)
        End Sub

    End Class

End Namespace
