' Client stand-in (UI API): the user's side - typed commands, one a line, each raising what the client would
' raise. Tests call StandInConsole.Execute directly; when the add-on runs its message loop
' (System.Windows.Forms.Application.Run) a background thread reads standard input and runs each line on the UI
' thread; the end of input raises aet_ShutDown.
Imports System.Globalization
Imports System.Text
Imports System.Threading

Namespace SAPbouiCOM

    Public Class StandInConsole

        Private Class Command
            Public Name As String
            Public Syntax As String
            Public Help As String
            ''' <summary>Runs with the arguments (quoted words kept together) and the raw text after the name.</summary>
            Public Run As Action(Of List(Of String), String)
        End Class

        Private Shared ReadOnly Commands As New List(Of Command)
        Private Shared startTimer As System.Windows.Forms.Timer
        Private Shared invoker As System.Windows.Forms.Control

        ''' <summary>The client's own action of a client menu (run between the before and after menu events);
        ''' menus without one (the add-on's) have no client action.</summary>
        Friend Shared ReadOnly ClientMenuActions As New Dictionary(Of String, Action)

        Shared Sub New()
            Add("help", "help", "lists the commands", AddressOf CmdHelp)
            Add("menus", "menus", "prints the menu tree", AddressOf CmdMenus)
            Add("menu", "menu <menuUID>", "clicks a menu: menu event before, the client's action, menu event after", AddressOf CmdMenu)
            Add("forms", "forms", "lists the open forms", AddressOf CmdForms)
            Add("answer", "answer <n>", "queues the button (1-3) the next message box answers", AddressOf CmdAnswer)
            Add("language", "language", "changes the UI language: drops the add-ons' menus, raises aet_LanguageChanged", AddressOf CmdLanguage)
            Add("sql", "sql <statement>", "runs the statement on the company database and prints the rows", AddressOf CmdSql)
            Add("open", "open <formType> [key]", "opens a client form of client-forms.xml (with a key: its record)", AddressOf CmdOpen)
            Add("show", "show <form>", "prints the form: title, mode, pane, the shown items with their values", AddressOf CmdShow)
            Add("set", "set <form> <item> <value>", "types a value into an edit text (et_VALIDATE)", AddressOf CmdSet)
            Add("cell", "cell <form> <item> <column> <row> <value>", "sets a matrix (row from 1) or grid (row from 0) cell", AddressOf CmdCell)
            Add("press", "press <form> <item>", "presses an item (et_ITEM_PRESSED; ""1"" saves or closes, ""2"" closes)", AddressOf CmdPress)
            Add("select", "select <form> <item> <value>", "selects a combo value (et_COMBO_SELECT), or grid rows r[,r…]", AddressOf CmdSelect)
            Add("check", "check <form> <item>", "ticks/unticks a check box or chooses an option button", AddressOf CmdCheck)
            Add("cfl", "cfl <form> <item> [<column> <row>] <key>[,<key>…]", "chooses rows from a choose-from-list (et_CHOOSE_FROM_LIST)", AddressOf CmdCfl)
            Add("link", "link <form> <item> <column> <row>", "presses a cell's link arrow (et_MATRIX_LINK_PRESSED)", AddressOf CmdLink)
            Add("sort", "sort <form> <item> <column>", "sorts a grid by a sortable column (the user's click on its title)", AddressOf CmdSort)
            Add("enter", "enter <form> <item>", "presses Enter in an item (et_KEY_DOWN, CharPressed 13)", AddressOf CmdEnter)
            Add("close", "close <form>", "closes a form (et_FORM_CLOSE, et_FORM_UNLOAD)", AddressOf CmdClose)
            Add("wait", "wait [seconds]", "waits until the add-on's background work has ended (at most 60 s or the seconds)", AddressOf CmdWait)
            Add("servicelayer", "servicelayer [<uri>|stop]", "starts (at http://localhost:<port>/<path>/) or stops the service layer stand-in", Sub(args, rest) ServiceLayerStandIn.ServiceLayer.Command(args))
        End Sub

        ''' <summary>Registers a command.</summary>
        Private Shared Sub Add(name As String, syntax As String, help As String, run As Action(Of List(Of String), String))
            Commands.Add(New Command With {.Name = name, .Syntax = syntax, .Help = help, .Run = run})
        End Sub

        ''' <summary>Runs one typed command and prints its results. Empty lines and lines starting with # are skipped.</summary>
        Public Shared Sub Execute(line As String)
            If line Is Nothing Then Return
            Dim text = line.Trim()
            If text = "" OrElse text.StartsWith("#") Then Return
            Console.WriteLine("> " & text)
            Dim name = text.Split({" "c, ControlChars.Tab}, 2)(0)
            Dim rest = text.Substring(name.Length).Trim()
            Dim cmd = Commands.FirstOrDefault(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            If cmd Is Nothing Then
                Console.WriteLine("error: unknown command '" & name & "' (type help)")
                Return
            End If
            Try
                If Application.Current Is Nothing Then Throw New InvalidOperationException("the add-on is not connected (no SboGuiApi.Connect)")
                cmd.Run(Tokenize(rest), rest)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Splits on blanks; "double quotes" keep blanks in a word ("" inside them is one quote).</summary>
        Friend Shared Function Tokenize(text As String) As List(Of String)
            Dim words As New List(Of String)
            Dim sb As New StringBuilder()
            Dim inQuotes = False, any = False
            Dim i = 0
            While i < text.Length
                Dim ch = text(i)
                If inQuotes Then
                    If ch = """"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                            sb.Append(""""c) : i += 1
                        Else
                            inQuotes = False
                        End If
                    Else
                        sb.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    inQuotes = True : any = True
                ElseIf Char.IsWhiteSpace(ch) Then
                    If any Then words.Add(sb.ToString()) : sb.Clear() : any = False
                Else
                    sb.Append(ch) : any = True
                End If
                i += 1
            End While
            If any Then words.Add(sb.ToString())
            Return words
        End Function

        Private Shared Function Arg(args As List(Of String), index As Integer, syntax As String) As String
            If index >= args.Count Then Throw New ArgumentException("usage: " & syntax)
            Return args(index)
        End Function

        ''' <summary>An open form named by its UniqueID, else the last opened form of that form type.</summary>
        Friend Shared Function FindForm(uidOrType As String) As Form
            Dim f = App.Forms.Find(uidOrType)
            If f Is Nothing Then f = App.Forms.All.LastOrDefault(Function(x) x.TypeEx = uidOrType)
            If f Is Nothing Then Throw New ArgumentException("no open form " & uidOrType)
            Return f
        End Function

        ''' <summary>The form's item, for the user's commands.</summary>
        Private Shared Function FindItem(args As List(Of String), syntax As String) As Item
            Return FindForm(Arg(args, 0, syntax)).Items.Item(Arg(args, 1, syntax))
        End Function

        Private Shared Function Num(text As String) As Integer
            Return Integer.Parse(text, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The Application of the last Connect.</summary>
        Private Shared ReadOnly Property App As Application
            Get
                Return Application.Current
            End Get
        End Property

        ' ---- commands ----

        Private Shared Sub CmdHelp(args As List(Of String), rest As String)
            For Each c In Commands
                Console.WriteLine("  {0,-28} {1}", c.Syntax, c.Help)
            Next
            Console.WriteLine("  (end of input shuts the client down; lines starting with # are comments)")
        End Sub

        Private Shared Sub CmdMenus(args As List(Of String), rest As String)
            PrintMenus(App.Menus, 1)
        End Sub

        Private Shared Sub PrintMenus(level As Menus, depth As Integer)
            For Each m In level.All
                Console.WriteLine("{0}{1}  ""{2}""{3}{4}", New String(" "c, depth * 2), m.UID, m.String,
                                  If(m.Type = 2, "  (pop-up)", ""), If(m.Enabled, "", "  (disabled)"))
                PrintMenus(m.SubMenus, depth + 1)
            Next
        End Sub

        Private Shared Sub CmdMenu(args As List(Of String), rest As String)
            Dim uid = Arg(args, 0, "menu <menuUID>")
            If Not App.Menus.Exists(uid) AndAlso Not ClientMenuActions.ContainsKey(uid) Then Throw New ArgumentException("no menu " & uid)
            If Not App.RaiseMenuEvent(uid, True) Then
                Console.WriteLine("menu {0}: cancelled by the add-on (BubbleEvent = False)", uid)
                Return
            End If
            Dim action As Action = Nothing
            If ClientMenuActions.TryGetValue(uid, action) Then action()
            App.RaiseMenuEvent(uid, False)
            Console.WriteLine("menu {0}: done", uid)
        End Sub

        Private Shared Sub CmdForms(args As List(Of String), rest As String)
            If App.Forms.Count = 0 Then
                Console.WriteLine("no open forms")
                Return
            End If
            For Each f In App.Forms.All
                Console.WriteLine("{0}  type={1}  count={2}  mode={3}  title=""{4}""{5}{6}", f.UniqueID, f.TypeEx, f.TypeCount, f.Mode, f.Title,
                                  If(f Is App.Forms.ActiveOrNothing, "  (active)", ""), If(f.Visible, "", "  (hidden)"))
            Next
        End Sub

        Private Shared Sub CmdAnswer(args As List(Of String), rest As String)
            Dim n = Integer.Parse(Arg(args, 0, "answer <n>"), CultureInfo.InvariantCulture)
            App.Answers.Enqueue(n)
            Console.WriteLine("the next message box answers {0}", n)
        End Sub

        ''' <summary>The client rebuilds its menus: the add-ons' menus are gone when aet_LanguageChanged is raised.</summary>
        Private Shared Sub CmdLanguage(args As List(Of String), rest As String)
            For Each uid In App.AddOnMenus
                Dim m = App.Menus.Find(uid)
                If m Is Nothing Then Continue For ' gone with its father
                Dim level = If(m.Father Is Nothing, App.Menus, m.Father.SubMenus)
                level.All.Remove(m)
            Next
            App.AddOnMenus.Clear()
            App.RaiseAppEvent(BoAppEventTypes.aet_LanguageChanged)
            Console.WriteLine("language changed")
        End Sub

        Private Shared Sub CmdSql(args As List(Of String), rest As String)
            If rest = "" Then Throw New ArgumentException("usage: sql <statement>")
            Dim t = SAPbobsCOM.StandInDb.Query(rest)
            If t.Columns.Count > 0 Then
                Console.WriteLine(String.Join(" | ", t.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.ColumnName)))
                For Each r As System.Data.DataRow In t.Rows
                    Console.WriteLine(String.Join(" | ", r.ItemArray.Select(AddressOf CellText)))
                Next
            End If
            Console.WriteLine("({0} rows)", t.Rows.Count)
        End Sub

        Private Shared Sub CmdOpen(args As List(Of String), rest As String)
            Dim type = Arg(args, 0, "open <formType> [key]")
            Dim f = ClientForms.Open(App, type, If(args.Count > 1, args(1), ""))
            If f Is Nothing Then
                Console.WriteLine("open {0}: cancelled by the add-on (BubbleEvent = False)", type)
            Else
                Console.WriteLine("opened {0} (type {1}, mode {2})", f.UniqueID, f.TypeEx, f.Mode)
            End If
        End Sub

        Private Shared Sub CmdSet(args As List(Of String), rest As String)
            Const syntax = "set <form> <item> <value>"
            Dim it = FindItem(args, syntax)
            UserActions.SetValue(it, Arg(args, 2, syntax))
            Console.WriteLine("{0} = {1}  (mode {2})", it.UniqueID, CType(it.Specific, EditText).Value, it.Form.Mode)
        End Sub

        Private Shared Sub CmdCell(args As List(Of String), rest As String)
            Const syntax = "cell <form> <item> <column> <row> <value>"
            Dim it = FindItem(args, syntax)
            UserActions.SetCell(it, Arg(args, 2, syntax), Num(Arg(args, 3, syntax)), Arg(args, 4, syntax))
            Console.WriteLine("{0} {1} row {2} set  (mode {3})", it.UniqueID, args(2), args(3), it.Form.Mode)
        End Sub

        Private Shared Sub CmdPress(args As List(Of String), rest As String)
            Dim it = FindItem(args, "press <form> <item>")
            Dim f = it.Form
            UserActions.Press(it)
            Console.WriteLine("pressed {0}{1}", it.UniqueID, If(f.IsOpen, "  (mode " & f.Mode.ToString() & ")", "  (form closed)"))
        End Sub

        Private Shared Sub CmdSelect(args As List(Of String), rest As String)
            Const syntax = "select <form> <item> <value>"
            Dim it = FindItem(args, syntax)
            UserActions.SelectValue(it, Arg(args, 2, syntax))
            If TypeOf it.Specific Is ComboBox Then
                Console.WriteLine("{0} = {1}  (mode {2})", it.UniqueID, CType(it.Specific, ComboBox).Value, it.Form.Mode)
            Else
                Console.WriteLine("{0}: {1} row(s) selected", it.UniqueID, CType(it.Specific, Grid).Rows.SelectedRows.Count)
            End If
        End Sub

        Private Shared Sub CmdCheck(args As List(Of String), rest As String)
            Dim it = FindItem(args, "check <form> <item>")
            UserActions.Check(it)
            Console.WriteLine("{0}: {1}  (mode {2})", it.UniqueID, ItemText(it), it.Form.Mode)
        End Sub

        Private Shared Sub CmdCfl(args As List(Of String), rest As String)
            Const syntax = "cfl <form> <item> [<column> <row>] <key>[,<key>…]"
            Dim it = FindItem(args, syntax)
            If args.Count >= 5 Then
                UserActions.Choose(it, args(2), Num(args(3)), args(4))
            Else
                UserActions.Choose(it, "", -1, Arg(args, 2, syntax))
            End If
        End Sub

        Private Shared Sub CmdLink(args As List(Of String), rest As String)
            Const syntax = "link <form> <item> <column> <row>"
            UserActions.Link(FindItem(args, syntax), Arg(args, 2, syntax), Num(Arg(args, 3, syntax)))
        End Sub

        Private Shared Sub CmdSort(args As List(Of String), rest As String)
            Const syntax = "sort <form> <item> <column>"
            Dim it = FindItem(args, syntax)
            UserActions.CheckReachable(it)
            If Not TypeOf it.Specific Is Grid Then Throw New InvalidOperationException("item " & it.UniqueID & " is no grid")
            CType(it.Specific, Grid).Sort(Arg(args, 2, syntax))
        End Sub

        Private Shared Sub CmdEnter(args As List(Of String), rest As String)
            Dim it = FindItem(args, "enter <form> <item>")
            UserActions.Enter(it)
            Console.WriteLine("enter in {0}", it.UniqueID)
        End Sub

        Private Shared Sub CmdClose(args As List(Of String), rest As String)
            Dim f = FindForm(Arg(args, 0, "close <form>"))
            If App.Forms.Close(f) Then
                Console.WriteLine("closed {0}", f.UniqueID)
            Else
                Console.WriteLine("close {0}: cancelled by the add-on (BubbleEvent = False)", f.UniqueID)
            End If
        End Sub

        ''' <summary>Pumps the message loop until no background work of the add-on has been seen for a moment.</summary>
        Private Shared Sub CmdWait(args As List(Of String), rest As String)
            Dim limit = If(args.Count > 0, Double.Parse(args(0), CultureInfo.InvariantCulture), 60.0)
            Dim clock = Diagnostics.Stopwatch.StartNew()
            Dim quiet = 0
            While clock.Elapsed.TotalSeconds < limit
                Try
                    If System.Windows.Forms.Application.MessageLoop Then System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                End Try
                Thread.Sleep(50)
                quiet = If(UiGate.Busy(), 0, quiet + 1)
                If quiet >= 4 AndAlso clock.ElapsedMilliseconds >= 300 Then
                    Console.WriteLine("background work ended ({0} ms)", clock.ElapsedMilliseconds)
                    Return
                End If
            End While
            Console.WriteLine("background work still running after {0} s", limit)
        End Sub

        Private Shared Sub CmdShow(args As List(Of String), rest As String)
            Dim f = FindForm(Arg(args, 0, "show <form>"))
            Using UiGate.Hold()
                Console.WriteLine("form {0}  type={1}  title=""{2}""  mode={3}  pane={4}", f.UniqueID, f.TypeEx, f.Title, f.Mode, f.PaneLevel)
                For Each it In f.Items.All.Where(Function(x) x.Shown)
                    Dim kind = it.Type.ToString().Substring(3).ToLowerInvariant()
                    Console.WriteLine("  {0,-12} {1,-14} {2}{3}", it.UniqueID, kind, ItemText(it), If(it.Enabled, "", "  (disabled)"))
                    If TypeOf it.Specific Is Grid Then ShowGrid(CType(it.Specific, Grid))
                    If TypeOf it.Specific Is Matrix Then ShowMatrix(CType(it.Specific, Matrix))
                Next
            End Using
        End Sub

        ''' <summary>An item's value as shown (captions in quotes, values after "=").</summary>
        Private Shared Function ItemText(it As Item) As String
            Dim sp = it.Specific
            Dim desc = If(it.Description = "", "", "  """ & it.Description & """")
            Select Case True
                Case TypeOf sp Is EditText : Return "= " & CType(sp, EditText).Value & desc
                Case TypeOf sp Is ComboBox
                    Dim c = CType(sp, ComboBox)
                    Dim sel = c.Selected
                    Return "= " & c.Value & If(sel Is Nothing, "", " """ & sel.Description & """") & "  [" &
                           String.Join(", ", c.ValidValues.All.Select(Function(v) v.Value & " """ & v.Description & """")) & "]" & desc
                Case TypeOf sp Is CheckBox
                    Dim c = CType(sp, CheckBox)
                    Return If(c.Checked, "[x] ", "[ ] ") & """" & c.Caption & """ = " & c.BoundValue
                Case TypeOf sp Is OptionBtn
                    Dim o = CType(sp, OptionBtn)
                    Return If(o.Selected, "(o) ", "( ) ") & """" & o.Caption & """"
                Case TypeOf sp Is Button : Return "[" & CType(sp, Button).Caption & "]"
                Case TypeOf sp Is StaticText : Return """" & CType(sp, StaticText).Caption & """"
                Case TypeOf sp Is Folder
                    Dim fo = CType(sp, Folder)
                    Return """" & fo.Caption & """" & If(fo.Selected, " (selected)", "")
                Case TypeOf sp Is LinkedButton : Return "-> " & it.LinkTo & " (object " & CType(sp, LinkedButton).LinkedObjectType & ")"
                Case TypeOf sp Is Grid
                    Dim g = CType(sp, Grid)
                    Return If(g.DataTable Is Nothing, "(no data table)", "data table " & g.DataTable.UniqueID & ", " & g.Rows.Count & " row(s)")
                Case TypeOf sp Is Matrix : Return CType(sp, Matrix).RowCount & " row(s)"
                Case Else : Return ""
            End Select
        End Function

        Private Shared Sub ShowGrid(g As Grid)
            If g.DataTable Is Nothing Then Return
            Dim t = g.DataTable
            Dim cols = Enumerable.Range(0, t.Columns.Count).Where(Function(i) g.Columns.Item(i).Visible).ToList()
            Console.WriteLine("      row | " & String.Join(" | ", cols.Select(Function(i) t.Columns.Item(i).Name)))
            For r = 0 To g.Rows.Count - 1
                Dim dr = g.GetDataTableRowIndex(r)
                Console.WriteLine("      {0,3}{1}| {2}", r, If(g.Rows.SelectedRows.Contains(r), "*", " "), String.Join(" | ", cols.Select(Function(i) DataTable.AsText(t.GetValue(i, dr)))))
            Next
        End Sub

        Private Shared Sub ShowMatrix(m As Matrix)
            Dim cols = m.Columns.All.Where(Function(c) c.Visible).ToList()
            Console.WriteLine("      row | " & String.Join(" | ", cols.Select(Function(c) c.UniqueID)))
            For r = 1 To m.RowCount
                Dim row = r
                Console.WriteLine("      {0,3} | {1}", r, String.Join(" | ", cols.Select(Function(c) c.Cells.Item(row).Value)))
            Next
        End Sub

        Private Shared Function CellText(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            End If
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        ' ---- standard input, once the add-on's message loop runs ----

        ''' <summary>Called by SboGuiApi.Connect on the add-on's (UI) thread. A WinForms timer ticks only inside
        ''' Application.Run, so the stdin reader starts only when the add-on really runs (never in tests).</summary>
        Friend Shared Sub Attach()
            If startTimer IsNot Nothing OrElse invoker IsNot Nothing Then Return
            Dim t As New System.Windows.Forms.Timer With {.Interval = 1}
            Try
                AddHandler t.Tick, AddressOf StartReader
                t.Start()
                startTimer = t
            Catch ex As Exception
                ' No windowing system (e.g. tests without a display): no stdin reader. The timer's finalizer
                ' would touch the missing windowing system again and end the process, so it must not run.
                GC.SuppressFinalize(t)
            End Try
        End Sub

        Private Shared Sub StartReader(sender As Object, e As EventArgs)
            ' A tick from Application.DoEvents outside Application.Run does not start the reader.
            If Not System.Windows.Forms.Application.MessageLoop Then Return
            startTimer.Stop()
            startTimer.Dispose()
            invoker = New System.Windows.Forms.Control()
            invoker.CreateControl()
            Dim handle = invoker.Handle
            Dim reader As New Thread(AddressOf ReadInput) With {.IsBackground = True, .Name = "stand-in stdin"}
            reader.Start()
        End Sub

        Private Shared Sub ReadInput()
            Do
                Dim line = Console.In.ReadLine()
                If line Is Nothing Then Exit Do
                invoker.Invoke(New Action(Sub() Execute(line)))
            Loop
            invoker.Invoke(New Action(AddressOf EndOfInput))
        End Sub

        Private Shared Sub EndOfInput()
            Console.WriteLine("[end of input: shutting down]")
            App.RaiseAppEvent(BoAppEventTypes.aet_ShutDown)
        End Sub

    End Class

End Namespace
