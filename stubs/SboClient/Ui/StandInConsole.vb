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
            Add("language", "language", "changes the UI language (raises aet_LanguageChanged)", AddressOf CmdLanguage)
            Add("sql", "sql <statement>", "runs the statement on the company database and prints the rows", AddressOf CmdSql)
        End Sub

        ''' <summary>Registers a command (later commands: set, cell, press, choose, combo, link, enter, open,
        ''' show, wait, close ...).</summary>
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

        Private Shared Sub CmdLanguage(args As List(Of String), rest As String)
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
