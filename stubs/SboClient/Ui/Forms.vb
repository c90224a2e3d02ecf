' Client stand-in (UI API): open forms and their items, choose-from-lists and query conditions (in memory).
Namespace SAPbouiCOM

    ''' <summary>The open forms by UniqueID (or by index); Item throws when the form is not open.</summary>
    Public Class Forms
        Inherits KeyedList(Of Form)
        Private active As Form
        Friend ReadOnly App As Application

        Friend Sub New(app As Application)
            MyBase.New(lockCount:=True)
            Me.App = app
        End Sub

        Protected Overrides Function KeyOf(x As Form) As String
            Return x.UniqueID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "Forms.Item: form " & key & " is not open"
        End Function

        Public ReadOnly Property ActiveForm As Form
            Get
                Using UiGate.Hold()
                    If active Is Nothing Then Throw New InvalidOperationException("Forms.ActiveForm: no form is open")
                    Return active
                End Using
            End Get
        End Property

        Public Function GetFormByTypeAndCount(type As Object, count As Integer) As Form
            Using UiGate.Hold()
                Dim t = CStr(type)
                Dim f = list.FirstOrDefault(Function(x) x.TypeEx = t AndAlso x.TypeCount = count)
                If f Is Nothing Then Throw New ArgumentException("Forms.GetFormByTypeAndCount: no open form of type " & t & " count " & count)
                Return f
            End Using
        End Function

        Friend ReadOnly Property ActiveOrNothing As Form
            Get
                Return active
            End Get
        End Property

        ''' <summary>Opens a new (empty) form and makes it the active one; the stand-in's side of opening forms.
        ''' A form whose UniqueID is open already is refused, as in the client.</summary>
        Friend Function Open(uid As String, typeEx As String) As Form
            Using UiGate.Hold()
                If Find(uid) IsNot Nothing Then Throw New ArgumentException("Form - already open: a form with UniqueID " & uid & " is open")
                Dim n = 1
                While list.Any(Function(x) x.TypeEx = typeEx AndAlso x.TypeCount = n)
                    n += 1
                End While
                Dim f As New Form(Me, uid, typeEx, n)
                list.Add(f)
                active = f
                Return f
            End Using
        End Function

        Friend Sub Activate(f As Form)
            active = f
        End Sub

        ''' <summary>Drops a form without events (its building failed, or it closes).</summary>
        Friend Sub Discard(f As Form)
            Using UiGate.Hold()
                list.Remove(f)
                If active Is f Then active = list.LastOrDefault()
            End Using
        End Sub

        ''' <summary>Closes a form: et_FORM_CLOSE before (the add-on may cancel it), the form leaves the
        ''' collection, then et_FORM_CLOSE and et_FORM_UNLOAD after. Returns False if cancelled.</summary>
        Friend Function Close(f As Form) As Boolean
            If Find(f.UniqueID) IsNot f Then Throw New ArgumentException("Form.Close: form " & f.UniqueID & " is not open")
            If Not App.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_CLOSE, True)) Then Return False
            Discard(f)
            App.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_CLOSE, False))
            App.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_UNLOAD, False))
            Return True
        End Function
    End Class

    Public Class Form
        Private ReadOnly owner As Forms

        Friend Sub New(owner As Forms, uid As String, typeEx As String, typeCount As Integer)
            Me.owner = owner
            UniqueID = uid
            Me.TypeEx = typeEx
            Me.TypeCount = typeCount
            Items = New Items(Me)
            DataSources = New DataSources(Me)
            ChooseFromLists = New ChooseFromLists()
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public ReadOnly Property TypeCount As Integer
        Public Property Title As String = ""
        Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public Property SupportedModes As Integer = -1
        Public Property PaneLevel As Integer = 1
        Public Property Visible As Boolean = True
        Public Property VisibleEx As Boolean = True
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DataSources As DataSources
        Public ReadOnly Property ChooseFromLists As ChooseFromLists
        Friend Property Frozen As Boolean
        ''' <summary>The UDO code (add-on UDO forms) or the client's object type (client forms), from the XML.</summary>
        Friend Property ObjectType As String = ""
        ''' <summary>A client form's key column (its records are loaded by "open &lt;type&gt; &lt;key&gt;").</summary>
        Friend Property KeyField As String = ""
        Friend Property BrowseBy As String = ""

        ''' <summary>The numeric form type (0 for a user form type).</summary>
        Public ReadOnly Property Type As Integer
            Get
                Dim t As Integer
                Integer.TryParse(TypeEx, t)
                Return t
            End Get
        End Property

        Public Sub Freeze(newVal As Boolean)
            Frozen = newVal
        End Sub

        Public Sub [Select]()
            owner.Activate(Me)
        End Sub

        ''' <summary>Closes the form as the user does (FORM_CLOSE before may cancel it).</summary>
        Public Sub Close()
            owner.Close(Me)
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return owner.Find(UniqueID) Is Me
            End Get
        End Property

        Friend ReadOnly Property App As Application
            Get
                Return owner.App
            End Get
        End Property

        ''' <summary>The document form of a "-" side form (same type count); the form itself otherwise.</summary>
        Friend Function DocumentForm() As Form
            If Not TypeEx.StartsWith("-") Then Return Me
            Return App.Forms.GetFormByTypeAndCount(TypeEx.Substring(1), TypeCount)
        End Function

        Friend Function NewEvent(t As BoEventTypes, before As Boolean, Optional itemUid As String = "") As ItemEvent
            Return New ItemEvent With {.EventType = t, .FormUID = UniqueID, .FormTypeEx = TypeEx, .FormMode = Mode,
                                       .ItemUID = itemUid, .BeforeAction = before, .ActionSuccess = Not before}
        End Function
    End Class

    ''' <summary>A form's items by UniqueID (or index); Item throws when the form has no such item.</summary>
    Public Class Items
        Inherits KeyedList(Of Item)
        Friend ReadOnly Form As Form

        Friend Sub New(form As Form)
            MyBase.New(lockCount:=True)
            Me.Form = form
        End Sub

        Public Function Add(uid As String, type As BoFormItemTypes) As Item
            Return AddUnique(uid, "Items.Add: item " & uid & " already exists on form " & Form.UniqueID, Function() New Item(Me, uid, type))
        End Function

        Protected Overrides Function KeyOf(x As Item) As String
            Return x.UniqueID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "Items.Item: form " & Form.UniqueID & " has no item " & key
        End Function
    End Class

    Public Class Item
        Private ReadOnly owner As Items
        Private spec As Object

        Friend Sub New(owner As Items, uid As String, type As BoFormItemTypes)
            Me.owner = owner
            UniqueID = uid
            Me.Type = type
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property AffectsFormMode As Boolean = True
        Public Property TextStyle As Integer
        Public Property ForeColor As Integer = -1
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property FromPane As Integer
        Public Property ToPane As Integer
        Public Property Description As String = ""
        ''' <summary>The item this one labels or links (from the XML's linkto).</summary>
        Friend Property LinkTo As String = ""

        ''' <summary>Shown: visible and on the form's pane (from/to pane 0 = on every pane).</summary>
        Friend ReadOnly Property Shown As Boolean
            Get
                If Not Visible Then Return False
                If FromPane = 0 AndAlso ToPane = 0 Then Return True
                Dim p = Form.PaneLevel
                Return p >= FromPane AndAlso (ToPane = 0 OrElse p <= ToPane)
            End Get
        End Property

        Friend ReadOnly Property Form As Form
            Get
                Return owner.Form
            End Get
        End Property

        ''' <summary>The item's specific object (EditText, ComboBox, CheckBox, OptionBtn, Button, StaticText,
        ''' Folder, LinkedButton, Grid or Matrix by the item type).</summary>
        Public ReadOnly Property Specific As Object
            Get
                Using UiGate.Hold()
                    If spec Is Nothing Then spec = NewSpecific()
                    Return spec
                End Using
            End Get
        End Property

        Private Function NewSpecific() As Object
            Select Case Type
                Case BoFormItemTypes.it_EDIT : Return New EditText(Me)
                Case BoFormItemTypes.it_COMBO_BOX : Return New ComboBox(Me)
                Case BoFormItemTypes.it_CHECK_BOX : Return New CheckBox(Me)
                Case BoFormItemTypes.it_OPTION_BUTTON : Return New OptionBtn(Me)
                Case BoFormItemTypes.it_BUTTON : Return New Button(Me)
                Case BoFormItemTypes.it_STATIC : Return New StaticText(Me)
                Case BoFormItemTypes.it_FOLDER : Return New Folder(Me)
                Case BoFormItemTypes.it_LINKED_BUTTON : Return New LinkedButton(Me)
                Case BoFormItemTypes.it_GRID : Return New Grid(Me)
                Case Else : Return New Matrix(Me)
            End Select
        End Function

        ''' <summary>Clicks the item as the user does (UserActions.Press: buttons and "1", folders, check
        ''' boxes, option buttons).</summary>
        Public Sub Click(Optional clickType As BoCellClickType = BoCellClickType.ct_Regular)
            UserActions.Press(Me)
        End Sub
    End Class

    Public Interface IChooseFromList
        ReadOnly Property UniqueID As String
        ReadOnly Property ObjectType As String
    End Interface

    Public Class ChooseFromList
        Implements IChooseFromList

        Friend Sub New(uid As String, objectType As String)
            Me.UniqueID = uid
            Me.ObjectType = objectType
        End Sub

        Public ReadOnly Property UniqueID As String Implements IChooseFromList.UniqueID
        ''' <summary>The business object the list chooses from (e.g. "2" business partners).</summary>
        Public ReadOnly Property ObjectType As String Implements IChooseFromList.ObjectType
        Friend ReadOnly Property Conditions As New Global.SAPbouiCOM.Conditions
        Friend Property MultiSelection As Boolean
    End Class

    Public Class ChooseFromLists
        Inherits KeyedList(Of ChooseFromList)

        Friend Function Add(uid As String, objectType As String) As ChooseFromList
            Return AddUnique(uid, "ChooseFromLists: " & uid & " already exists", Function() New ChooseFromList(uid, objectType))
        End Function

        Protected Overrides Function KeyOf(x As ChooseFromList) As String
            Return x.UniqueID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "ChooseFromLists.Item: no choose-from-list " & key
        End Function
    End Class

    Public Class Conditions
        Private ReadOnly list As New List(Of Condition)

        Public Function Add() As Condition
            Dim c As New Condition
            list.Add(c)
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function Item(index As Integer) As Condition
            Return list(index)
        End Function
    End Class

    Public Class Condition
        Public Property [Alias] As String = ""
        Public Property CondVal As String = ""
        Public Property Operation As BoConditionOperation = BoConditionOperation.co_EQUAL
    End Class

End Namespace
