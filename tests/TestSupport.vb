Imports System.Diagnostics
Imports System.IO
Imports Npgsql

''' <summary>
''' Fresh company databases on the local PostgreSQL, and the add-on run as the client runs it.
''' </summary>
Public Module TestSupport
    Public ReadOnly Property ServerConnection As String
        Get
            Return If(Environment.GetEnvironmentVariable("TEST_PG"), "Host=localhost;Username=postgres;Password=postgres")
        End Get
    End Property

    ''' <summary>Drops and creates the database; returns its connection string.</summary>
    Public Function FreshDatabase(name As String) As String
        NpgsqlConnection.ClearAllPools()
        Using con As New NpgsqlConnection(ServerConnection & ";Database=postgres")
            con.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & name & " WITH (FORCE)", con) : cmd.ExecuteNonQuery() : End Using
            Using cmd As New NpgsqlCommand("CREATE DATABASE " & name, con) : cmd.ExecuteNonQuery() : End Using
        End Using
        Return ServerConnection & ";Database=" & name
    End Function

    Public Function Scalar(db As String, sql As String) As Object
        Using con As New NpgsqlConnection(db)
            con.Open()
            Using cmd As New NpgsqlCommand(sql, con)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The README's tax-service store: account 1001 (key KEY-1001) with companies MAIN (id 7) and WEST (id 8).</summary>
    Public Const ReadmeStore = "{ ""accounts"": [ { ""accountId"": 1001, ""licenseKey"": ""KEY-1001"" } ], ""companies"": [ " &
        "{ ""id"": 7, ""accountId"": 1001, ""companyCode"": ""MAIN"", ""name"": ""Main company"" }, { ""id"": 8, ""accountId"": 1001, ""companyCode"": ""WEST"", ""name"": ""West branch"" } ] }"

    ''' <summary>Starts the add-on in this process, as the client does (New AvaTax), on a fresh database and a fresh
    ''' tax-service store (ReadmeStore); returns the database's connection string.</summary>
    Public Function StartAddon(dbName As String) As String
        Dim db = FreshDatabase(dbName)
        Environment.SetEnvironmentVariable("SBO_STANDIN_DB", db)
        Dim store = Path.Combine(Path.GetTempPath(), dbName & "-store.json")
        File.WriteAllText(store, ReadmeStore)
        Environment.SetEnvironmentVariable("TAXSERVICE_STORE", store)
        Dim output = Capture(Sub()
                                 Dim addon As New Global.Avatax.AvaTax()
                             End Sub)
        Assert.Contains("AvaTax add-on successfully started", output)
        ' The add-on reads its settings before it creates their tables, so on a fresh database the values of the
        ' previous test in this process would stay: read this database's, as the add-on's next start would.
        Valrabex.AvataxLogic.AvataxSettings.Load()
        Return db
    End Function

    ''' <summary>Types one command into the client stand-in and returns what it printed.</summary>
    Public Function Run(command As String) As String
        Return Capture(Sub() SAPbouiCOM.StandInConsole.Execute(command))
    End Function

    Private Function Capture(work As Action) As String
        Dim previous = Console.Out
        Using sw As New StringWriter()
            Console.SetOut(sw)
            Try
                work()
            Finally
                Console.SetOut(previous)
            End Try
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>Starts Avatax.exe on the database, types the commands, and returns its output and exit code.</summary>
    Public Function RunAddon(db As String, commands As String, ByRef exitCode As Integer) As String
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(TestSupport).Assembly.Location), "Avatax.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & db & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .WorkingDirectory = Path.GetDirectoryName(exe)}
        psi.EnvironmentVariables.Remove("SBO_STANDIN_DB")
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(commands)
            p.StandardInput.Close()
            If Not p.WaitForExit(180000) Then p.Kill()
            exitCode = p.ExitCode
            Return output.Result
        End Using
    End Function
End Module
