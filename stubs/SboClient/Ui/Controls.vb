' Client stand-in (UI API): the specific objects of form items (edit texts, combo boxes, check boxes, option
' buttons, buttons, static texts, folders, link buttons) and their bindings to the form's data sources.
Namespace SAPbouiCOM

    ''' <summary>What every item's specific object shares: its item and its binding.</summary>
    Public MustInherit Class ItemSpecific
        Friend Sub New(item As Item)
            Me.Item = item
            DataBind = New DataBind(Me)
        End Sub

        Public ReadOnly Property Item As Item
        Public ReadOnly Property DataBind As DataBind
        ''' <summary>The value when the item is not bound.</summary>
        Friend LocalValue As String = ""
        ''' <summary>Set when this object is the specific of a matrix cell (the value is the cell's).</summary>
        Friend CellOf As Cell

        ''' <summary>The item's value: the matrix cell's, or read from / written to the bound data source, else
        ''' kept on the item.</summary>
        Friend Property BoundValue As String
            Get
                Using UiGate.Hold()
                    If CellOf IsNot Nothing Then Return CellOf.Value
                    If DataBind.DataBound Then Return DataBind.Read()
                    Return LocalValue
                End Using
            End Get
            Set(value As String)
                Using UiGate.Hold()
                    value = If(value, "")
                    Dim old = BoundValue
                    If CellOf IsNot Nothing Then
                        CellOf.Value = value
                    ElseIf DataBind.DataBound Then
                        DataBind.Write(value)
                    Else
                        LocalValue = value
                    End If
                    If old <> value Then Changed()
                End Using
            End Set
        End Property

        ''' <summary>A changed value of an item that affects the form mode turns OK mode into Update mode (as
        ''' the client does for the user's edits and for values the add-on sets through the item), on a "-" side
        ''' form its document form's as well.</summary>
        Friend Sub Changed()
            Dim f = Item.Form
            If Item.AffectsFormMode Then
                For Each target In {f, f.DocumentForm()}
                    If target.Mode = BoFormMode.fm_OK_MODE Then target.Mode = BoFormMode.fm_UPDATE_MODE
                Next
            End If
            ClientDocuments.Changed(Me)
        End Sub
    End Class

    Public Class DataBind
        Private ReadOnly owner As ItemSpecific

        Friend Sub New(owner As ItemSpecific)
            Me.owner = owner
        End Sub

        Public ReadOnly Property DataBound As Boolean
        ''' <summary>The DB data source's table; empty for a user data source.</summary>
        Public ReadOnly Property TableName As String = ""
        ''' <summary>The field (DB data source) or the user data source's UID.</summary>
        Public ReadOnly Property [Alias] As String = ""

        Public Sub SetBound(bound As Boolean, Optional tableName As String = "", Optional [alias] As String = "")
            _DataBound = bound
            _TableName = If(tableName, "")
            _Alias = If([alias], "")
        End Sub

        ''' <summary>The item's form's data sources; a "-" side form's are its document form's (same type count).</summary>
        Private Function Sources() As DataSources
            Return owner.Item.Form.DocumentForm().DataSources
        End Function

        ''' <summary>The bound value: a user data source's, row 0 of a data table's column, or the DB data
        ''' source's field at its Offset ("" while it holds no record).</summary>
        Friend Function Read() As String
            Dim ds = Sources()
            If TableName = "" Then Return ds.UserDataSources.Item([Alias]).Value
            If ds.DataTables.Has(TableName) Then
                Dim t = ds.DataTables.Item(TableName)
                If t.Rows.Count = 0 Then Return ""
                Return DataTable.AsText(t.GetValue([Alias], 0))
            End If
            Dim db = ds.DBDataSources.Item(TableName)
            If db.Offset >= db.Size Then Return ""
            Return CStr(db.GetValue([Alias], db.Offset))
        End Function

        ''' <summary>Writes the bound value (a data table or DB data source without a record gets one).</summary>
        Friend Sub Write(value As String)
            Dim ds = Sources()
            If TableName = "" Then
                ds.UserDataSources.Item([Alias]).Value = value
            ElseIf ds.DataTables.Has(TableName) Then
                Dim t = ds.DataTables.Item(TableName)
                If t.Rows.Count = 0 Then t.Rows.Add()
                t.SetValue([Alias], 0, value)
            Else
                Dim db = ds.DBDataSources.Item(TableName)
                If db.Offset >= db.Size Then db.InsertRecord(db.Size)
                db.SetValue([Alias], db.Offset, value)
            End If
        End Sub
    End Class

    Public Class EditText
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        ''' <summary>The choose-from-list the item opens (from the XML) and the field it shows.</summary>
        Friend Property ChooseFromListUID As String = ""
        Friend Property ChooseFromListAlias As String = ""

        Public Property Value As String
            Get
                Return BoundValue
            End Get
            Set(v As String)
                BoundValue = v
            End Set
        End Property

        ''' <summary>The text as shown (the stand-in shows the value as it is).</summary>
        Public Property [String] As String
            Get
                Return BoundValue
            End Get
            Set(v As String)
                BoundValue = v
            End Set
        End Property
    End Class

    Public Class StaticText
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        Public Property Caption As String = ""
    End Class

    Public Class Button
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        Public Property Caption As String = ""
    End Class

    Public Class LinkedButton
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        ''' <summary>The business object the arrow opens (e.g. "2" business partner).</summary>
        Public Property LinkedObjectType As String = ""
    End Class

    Public Class CheckBox
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
        Public Property Caption As String = ""

        Public Property Checked As Boolean
            Get
                Return BoundValue = ValOn
            End Get
            Set(v As Boolean)
                BoundValue = If(v, ValOn, ValOff)
            End Set
        End Property
    End Class

    ''' <summary>Option buttons grouped with GroupWith; selecting one clears the others of its group.</summary>
    Public Class OptionBtn
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        Public Property ValOn As String = "1"
        Public Property ValOff As String = ""
        Public Property Caption As String = ""
        Friend Group As New List(Of OptionBtn)

        ''' <summary>Bound: selected exactly when the bound field holds this button's ValOn (the buttons of a
        ''' group share one field, each with its own ValOn; one data source bound to the buttons of several
        ''' groups holds only the last choice of any of them). Unbound: choosing one clears the others of
        ''' its group.</summary>
        Public Property Selected As Boolean
            Get
                Using UiGate.Hold()
                    If DataBind.DataBound Then Return BoundValue = ValOn
                    Return LocalValue = "Y"
                End Using
            End Get
            Set(v As Boolean)
                Using UiGate.Hold()
                    If v Then
                        For Each o In Group
                            If o IsNot Me Then o.LocalValue = ""
                        Next
                    End If
                    If DataBind.DataBound Then
                        LocalValue = If(v, "Y", "")
                        If v Then BoundValue = ValOn
                    ElseIf LocalValue <> If(v, "Y", "") Then
                        LocalValue = If(v, "Y", "")
                        Changed()
                    End If
                End Using
            End Set
        End Property

        Public Sub GroupWith(itemUid As String)
            Using UiGate.Hold()
                Dim other = CType(Item.Form.Items.Item(itemUid).Specific, OptionBtn)
                For Each o In other.Group
                    If Not Group.Contains(o) Then Group.Add(o)
                Next
                If Not Group.Contains(Me) Then Group.Add(Me)
                If Not Group.Contains(other) Then Group.Add(other)
                For Each o In Group
                    o.Group = Group
                Next
            End Using
        End Sub
    End Class

    Public Class Folder
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
        End Sub

        Public Property Caption As String = ""
        Public Property Pane As Integer
        Friend Group As New List(Of Folder)

        Public ReadOnly Property Selected As Boolean
            Get
                Return LocalValue = "Y"
            End Get
        End Property

        ''' <summary>Selects the folder (clears the others of its group) and shows its pane.</summary>
        Public Sub [Select]()
            Using UiGate.Hold()
                For Each f In Group
                    f.LocalValue = ""
                Next
                LocalValue = "Y"
                If Pane > 0 Then Item.Form.PaneLevel = Pane
            End Using
        End Sub

        Public Sub GroupWith(itemUid As String)
            Using UiGate.Hold()
                Dim other = CType(Item.Form.Items.Item(itemUid).Specific, Folder)
                For Each f In other.Group
                    If Not Group.Contains(f) Then Group.Add(f)
                Next
                If Not Group.Contains(Me) Then Group.Add(Me)
                If Not Group.Contains(other) Then Group.Add(other)
                For Each f In Group
                    f.Group = Group
                Next
            End Using
        End Sub
    End Class

    Public Class ComboBox
        Inherits ItemSpecific

        Friend Sub New(item As Item)
            MyBase.New(item)
            ValidValues = New ValidValues()
        End Sub

        Public ReadOnly Property ValidValues As ValidValues

        ''' <summary>The selected value (empty when none).</summary>
        Public ReadOnly Property Value As String
            Get
                Return BoundValue
            End Get
        End Property

        ''' <summary>The selected valid value, or Nothing.</summary>
        Public ReadOnly Property Selected As ValidValue
            Get
                Dim v = BoundValue
                Return ValidValues.All.FirstOrDefault(Function(x) x.Value = v)
            End Get
        End Property

        ''' <summary>Selects by index (the default) or by value; throws when there is no such valid value.</summary>
        Public Sub [Select](value As Object, Optional searchKey As BoSearchKey = BoSearchKey.psk_Index)
            Using UiGate.Hold()
                BoundValue = ValidValues.Find(value, searchKey).Value
            End Using
        End Sub

        Public Sub SelectExclusive(value As Object, Optional searchKey As BoSearchKey = BoSearchKey.psk_Index)
            [Select](value, searchKey)
        End Sub
    End Class

    Public Class ValidValues
        Private ReadOnly list As New List(Of ValidValue)

        Public ReadOnly Property Count As Integer
            Get
                Using UiGate.Hold()
                    Return list.Count
                End Using
            End Get
        End Property

        ''' <summary>Adds a value; a value that is already there is refused (throws).</summary>
        Public Function Add(value As String, description As String) As ValidValue
            Using UiGate.Hold()
                If list.Any(Function(x) x.Value = value) Then Throw New ArgumentException("ValidValues.Add: value " & value & " already exists")
                Dim v As New ValidValue(value, description)
                list.Add(v)
                Return v
            End Using
        End Function

        Public Function Item(index As Object) As ValidValue
            Return Find(index, If(TypeOf index Is String, BoSearchKey.psk_ByValue, BoSearchKey.psk_Index))
        End Function

        Public Sub Remove(index As Object, Optional searchKey As BoSearchKey = BoSearchKey.psk_Index)
            Using UiGate.Hold()
                list.Remove(Find(index, searchKey))
            End Using
        End Sub

        ''' <summary>By index (an index that is no number is refused) or by value.</summary>
        Friend Function Find(index As Object, searchKey As BoSearchKey) As ValidValue
            If searchKey = BoSearchKey.psk_Index Then
                If TypeOf index Is String AndAlso Not IsNumeric(index) Then Throw New ArgumentException("ValidValues: '" & CStr(index) & "' is no index (select by value with psk_ByValue)")
                Dim i = CInt(index)
                If i < 0 OrElse i >= list.Count Then Throw New ArgumentOutOfRangeException("index", "ValidValues: no valid value at index " & i)
                Return list(i)
            End If
            Using UiGate.Hold()
                Dim v = list.FirstOrDefault(Function(x) x.Value = CStr(index))
                If v Is Nothing Then Throw New ArgumentException("ValidValues: no valid value " & CStr(index))
                Return v
            End Using
        End Function

        Friend ReadOnly Property All As List(Of ValidValue)
            Get
                Return list
            End Get
        End Property
    End Class

    Public Class ValidValue
        Friend Sub New(value As String, description As String)
            Me.Value = value
            Me.Description = description
        End Sub

        Public ReadOnly Property Value As String
        Public ReadOnly Property Description As String
    End Class

End Namespace
