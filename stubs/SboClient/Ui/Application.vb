' Client stand-in (UI API): the connection, the application object with its events, filters, status bar,
' message boxes and menus built from the client's batch XML.
Imports System.Xml

Namespace SAPbouiCOM

    Public Class SboGuiApi
        Private app As Application

        ''' <summary>The text is the PostgreSQL connection string of the company database; the environment
        ''' variable SBO_STANDIN_DB overrides it. Each Connect starts a new Application (new menus, forms,
        ''' filters and event handlers).</summary>
        Public Sub Connect(connectionString As String)
            Dim env = Environment.GetEnvironmentVariable("SBO_STANDIN_DB")
            If Not String.IsNullOrEmpty(env) Then connectionString = env
            If String.IsNullOrEmpty(connectionString) Then Throw New ArgumentException("SboGuiApi.Connect: no connection string (argument or SBO_STANDIN_DB)")
            SAPbobsCOM.StandInDb.ConnectionString = connectionString
            UiGate.Start()
            app = New Application()
            Application.Current = app
            StandInConsole.Attach()
        End Sub

        Public Function GetApplication(Optional connectionId As Integer = -1) As Application
            If app Is Nothing Then Throw New InvalidOperationException("SboGuiApi.GetApplication: not connected")
            Return app
        End Function
    End Class

    Partial Public Class Application
        ''' <summary>The Application of the last Connect (the one the typed commands act on).</summary>
        Friend Shared Current As Application

        Public Event AppEvent(ByVal EventType As BoAppEventTypes)
        Public Event MenuEvent(ByRef pVal As Global.SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As Global.SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As Global.SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Private ReadOnly comp As New UICompany()
        Private ReadOnly formList As Global.SAPbouiCOM.Forms
        Private ReadOnly menuList As New Global.SAPbouiCOM.Menus(Nothing)
        Private ReadOnly bar As New Global.SAPbouiCOM.StatusBar()
        Private filter As EventFilters
        Private lastBatch As String = "<Results/>"
        Friend ReadOnly Answers As New Queue(Of Integer)
        ''' <summary>Menus added by the add-on (their events always reach it).</summary>
        Friend ReadOnly AddOnMenus As New HashSet(Of String)

        Friend Sub New()
            formList = New Global.SAPbouiCOM.Forms(Me)
            ' The client's own top menu that add-on menus hang under.
            menuList.AddNew("43520", "Modules", 2, -1)
        End Sub

        Public ReadOnly Property Company As UICompany
            Get
                Return comp
            End Get
        End Property

        Public ReadOnly Property Forms As Global.SAPbouiCOM.Forms
            Get
                Return formList
            End Get
        End Property

        Public ReadOnly Property Menus As Global.SAPbouiCOM.Menus
            Get
                Return menuList
            End Get
        End Property

        Public ReadOnly Property StatusBar As Global.SAPbouiCOM.StatusBar
            Get
                Return bar
            End Get
        End Property

        Public ReadOnly Property IsHostedEnvironment As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub SetFilter(filters As EventFilters)
            filter = filters
        End Sub

        Public Sub SetStatusBarMessage(text As String, Optional seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional isError As Boolean = True)
            StatusBar.Print(If(isError, "error", "warning"), text)
        End Sub

        ''' <summary>Prints the text and the buttons; returns the answer queued by the `answer` command,
        ''' else the default button (1-based).</summary>
        Public Function MessageBox(text As String, Optional defaultBtn As Integer = 1, Optional btn1Caption As String = "Ok", Optional btn2Caption As String = "", Optional btn3Caption As String = "") As Integer
            Dim buttons As New List(Of String)
            For Each b In {btn1Caption, btn2Caption, btn3Caption}
                If String.IsNullOrEmpty(b) Then Exit For
                buttons.Add(b)
            Next
            Dim shown = String.Join(" ", buttons.Select(Function(b, i) String.Format("[{0}:{1}]", i + 1, b)))
            Using UiGate.Hold()
                Dim answer = If(Answers.Count > 0, Answers.Dequeue(), defaultBtn)
                Console.WriteLine("[messagebox] {0} {1} -> {2}", text, shown, answer)
                Return answer
            End Using
        End Function

        ''' <summary>Runs the client's batch XML. Menus: &lt;Application&gt;&lt;Menus&gt;&lt;action type="add"&gt;&lt;Menu
        ''' UniqueID= String= FatherUID= Type= Position= Image= Enabled= /&gt;… (a Menu may nest &lt;Menus&gt;&lt;action…
        ''' for its sub-menus); a menu whose UniqueID exists, or whose father does not, is refused (the rest
        ''' goes on) and GetLastBatchResults reports it. Forms: &lt;Application&gt;&lt;forms&gt;&lt;action type="add"&gt;
        ''' &lt;form …&gt; in the shape FormXml.vb describes; a form that cannot be built (e.g. its UniqueID is open
        ''' already) is refused, the rest goes on, and the call then throws with the refusals.</summary>
        Public Sub LoadBatchActions(xml As String)
            Dim doc As New XmlDocument()
            doc.LoadXml(xml)
            Dim errors As New List(Of String)
            Dim formErrors As New List(Of String)
            Using UiGate.Hold()
                For Each menus As XmlElement In doc.SelectNodes("/Application/Menus")
                    AddMenus(menus, "", errors)
                Next
                For Each action As XmlElement In doc.SelectNodes("/Application/forms/action")
                    If action.GetAttribute("type") <> "add" Then Throw New NotImplementedException("Application.LoadBatchActions: form action '" & action.GetAttribute("type") & "' is not implemented in the client stand-in")
                    For Each f As XmlElement In action.SelectNodes("form")
                        Try
                            FormXml.Build(Me, f)
                        Catch ex As Exception
                            formErrors.Add("Form " & f.GetAttribute("uid") & ": " & ex.Message)
                        End Try
                    Next
                Next
            End Using
            Dim res As New XmlDocument()
            Dim root = res.AppendChild(res.CreateElement("Results"))
            For Each e In errors.Concat(formErrors)
                root.AppendChild(res.CreateElement("Error")).InnerText = e
            Next
            lastBatch = res.OuterXml
            If formErrors.Count > 0 Then Throw New InvalidOperationException(String.Join("; ", formErrors))
        End Sub

        ''' <summary>The Menu elements of a Menus element's add actions; a Menu may hold its sub-menus in its
        ''' own Menus element (their FatherUID defaults to it).</summary>
        Private Sub AddMenus(menus As XmlElement, father As String, errors As List(Of String))
            For Each action As XmlElement In menus.SelectNodes("action")
                Dim kind = action.GetAttribute("type")
                If kind <> "add" Then Throw New NotImplementedException("Application.LoadBatchActions: menu action '" & kind & "' is not implemented in the client stand-in")
                For Each m As XmlElement In action.SelectNodes("Menu")
                    Dim err = AddMenu(m, father)
                    If err IsNot Nothing Then errors.Add(err)
                    For Each subMenus As XmlElement In m.SelectNodes("Menus")
                        AddMenus(subMenus, m.GetAttribute("UniqueID"), errors)
                    Next
                Next
            Next
        End Sub

        Private Function AddMenu(m As XmlElement, defaultFather As String) As String
            Dim uid = m.GetAttribute("UniqueID")
            Dim father = If(m.HasAttribute("FatherUID"), m.GetAttribute("FatherUID"), defaultFather)
            If uid = "" Then Return "Menu without UniqueID"
            If menuList.Find(uid) IsNot Nothing Then Return "Menu " & uid & ": a menu with this UniqueID already exists"
            Dim parent As Global.SAPbouiCOM.Menus = menuList
            If father <> "" Then
                Dim f = menuList.Find(father)
                If f Is Nothing Then Return "Menu " & uid & ": father menu " & father & " does not exist"
                parent = f.SubMenus
            End If
            Dim type = 1, position = -1
            Integer.TryParse(m.GetAttribute("Type"), type)
            If m.HasAttribute("Position") Then Integer.TryParse(m.GetAttribute("Position"), position)
            Dim item = parent.AddNew(uid, m.GetAttribute("String"), type, position)
            item.Image = m.GetAttribute("Image")
            If m.GetAttribute("Enabled") = "0" Then item.Enabled = False
            AddOnMenus.Add(uid)
            Return Nothing
        End Function

        ''' <summary>The results of the last LoadBatchActions: &lt;Results&gt; with one &lt;Error&gt; per refused action.</summary>
        Public Function GetLastBatchResults() As String
            Return lastBatch
        End Function

        ' ---- raising events (the stand-in's side) ----

        Friend Sub RaiseAppEvent(t As BoAppEventTypes)
            Using UiGate.Hold()
                RaiseEvent AppEvent(t)
            End Using
        End Sub

        ''' <summary>Raises one menu event; returns BubbleEvent. Menus of the add-on always reach it, others
        ''' pass the et_MENU_CLICK filter by menu UID or by the active form's type.</summary>
        Friend Function RaiseMenuEvent(menuUid As String, before As Boolean) As Boolean
            Dim bubble = True
            If Not AddOnMenus.Contains(menuUid) Then
                Dim active = formList.ActiveOrNothing
                If Not (Passes(BoEventTypes.et_MENU_CLICK, menuUid) OrElse (active IsNot Nothing AndAlso Passes(BoEventTypes.et_MENU_CLICK, active.TypeEx))) Then Return True
            End If
            Dim ev As New Global.SAPbouiCOM.MenuEvent With {.MenuUID = menuUid, .BeforeAction = before}
            Using UiGate.Hold()
                RaiseEvent MenuEvent(ev, bubble)
            End Using
            Return bubble
        End Function

        ''' <summary>Raises one item event if the filter lets it through; returns BubbleEvent (always True for
        ''' an after event).</summary>
        Friend Function RaiseItemEvent(ev As Global.SAPbouiCOM.ItemEvent) As Boolean
            Dim bubble = True
            If Not Passes(ev.EventType, ev.FormTypeEx) Then Return True
            Using UiGate.Hold()
                RaiseEvent ItemEvent(ev.FormUID, ev, bubble)
            End Using
            Return bubble OrElse Not ev.BeforeAction
        End Function

        ''' <summary>Raises one form-data event if the filter lets it through; returns BubbleEvent.</summary>
        Friend Function RaiseFormDataEvent(info As Global.SAPbouiCOM.BusinessObjectInfo) As Boolean
            Dim bubble = True
            If Not Passes(info.EventType, info.FormTypeEx) Then Return True
            Using UiGate.Hold()
                RaiseEvent FormDataEvent(info, bubble)
            End Using
            Return bubble OrElse Not info.BeforeAction
        End Function

        ''' <summary>No filter set: every event passes. Otherwise the event type must be in the filter and,
        ''' when its entry lists form types, the form type must be one of them.</summary>
        Friend Function Passes(t As BoEventTypes, formType As String) As Boolean
            If filter Is Nothing Then Return True
            Dim f = filter.Find(t)
            If f Is Nothing Then Return False
            Return f.FormTypes.Count = 0 OrElse f.FormTypes.Contains(formType)
        End Function
    End Class

    ''' <summary>Application.Company: the DI side of the same connection.</summary>
    Public Class UICompany
        Public Function GetDICompany() As SAPbobsCOM.Company
            Return SAPbobsCOM.Company.StandInConnect()
        End Function
    End Class

    Public Class StatusBar
        ''' <summary>Prints "[status:&lt;type&gt;] &lt;text&gt;".</summary>
        Public Sub SetText(text As String, Optional seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Warning)
            Dim name As String
            Select Case type
                Case BoStatusBarMessageType.smt_Error : name = "error"
                Case BoStatusBarMessageType.smt_Warning : name = "warning"
                Case BoStatusBarMessageType.smt_Success : name = "success"
                Case Else : name = "none"
            End Select
            Print(name, text)
        End Sub

        Friend Sub Print(name As String, text As String)
            Console.WriteLine("[status:{0}] {1}", name, text)
        End Sub
    End Class

    Public Class EventFilters
        Private ReadOnly list As New List(Of EventFilter)

        Public Function Add(eventType As BoEventTypes) As EventFilter
            Dim f = Find(eventType)
            If f Is Nothing Then
                f = New EventFilter(eventType)
                list.Add(f)
            End If
            Return f
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function Item(index As Integer) As EventFilter
            Return list(index)
        End Function

        Friend Function Find(t As BoEventTypes) As EventFilter
            Return list.FirstOrDefault(Function(f) f.EventType = t)
        End Function
    End Class

    Public Class EventFilter
        Friend ReadOnly FormTypes As New HashSet(Of String)

        Friend Sub New(t As BoEventTypes)
            EventType = t
        End Sub

        Public ReadOnly Property EventType As BoEventTypes

        ''' <summary>Lets events of this type through for the form type (also a menu UID for et_MENU_CLICK).</summary>
        Public Sub AddEx(formType As String)
            FormTypes.Add(formType)
        End Sub
    End Class

    Public Class Menus
        Private ReadOnly list As New List(Of MenuItem)
        Private ReadOnly owner As MenuItem

        Friend Sub New(owner As MenuItem)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>A menu anywhere below this level by UniqueID, or by position at this level; throws if absent.</summary>
        Public Function Item(index As Object) As MenuItem
            If TypeOf index Is String Then
                Dim m = Find(CStr(index))
                If m Is Nothing Then Throw New ArgumentException("Menus.Item: menu " & CStr(index) & " not found")
                Return m
            End If
            Return list(CInt(index))
        End Function

        Public Function Exists(uid As String) As Boolean
            Return Find(uid) IsNot Nothing
        End Function

        Friend Function Find(uid As String) As MenuItem
            For Each m In list
                If m.UID = uid Then Return m
                Dim s = m.SubMenus.Find(uid)
                If s IsNot Nothing Then Return s
            Next
            Return Nothing
        End Function

        Friend Function AddNew(uid As String, text As String, type As Integer, position As Integer) As MenuItem
            Dim m As New MenuItem(uid, text, type, owner)
            If position < 0 OrElse position > list.Count Then list.Add(m) Else list.Insert(position, m)
            Return m
        End Function

        Friend ReadOnly Property All As List(Of MenuItem)
            Get
                Return list
            End Get
        End Property
    End Class

    Public Class MenuItem
        Friend Sub New(uid As String, text As String, type As Integer, father As MenuItem)
            Me.UID = uid
            Me.String = text
            Me.Type = type
            Me.Father = father
            SubMenus = New Menus(Me)
        End Sub

        Public ReadOnly Property UID As String
        Public Property [String] As String
        ''' <summary>As in the batch XML: 2 = pop-up (holds sub-menus), 1 = plain entry.</summary>
        Public ReadOnly Property Type As Integer
        Public Property Image As String = ""
        Public Property Enabled As Boolean = True
        Public ReadOnly Property SubMenus As Menus
        Friend ReadOnly Father As MenuItem
    End Class

End Namespace
