' Stand-in for the ERP's DI API: the PostgreSQL access shared by the DI and UI halves of the stand-in.
Imports System.Data
Imports System.IO
Imports Npgsql

Namespace SAPbobsCOM

    Friend Module StandInDb

        ' PostgreSQL connection string of the company database.
        Friend ConnectionString As String

        ' The stand-in's logged-in user (a superuser, row in OUSR).
        Friend CurrentUser As String = "manager"

        Private ReadOnly SchemaDone As New HashSet(Of String)

        ' Runs any statement (args bound as @p0, @p1, ...); returns the rows (an empty table for non-queries).
        Friend Function Query(sql As String, ParamArray args() As Object) As DataTable
            Using cn As New NpgsqlConnection(ConnectionString)
                cn.Open()
                Using cmd = MakeCommand(cn, sql, args), rd = cmd.ExecuteReader()
                    Dim dt As New DataTable()
                    For i = 0 To rd.FieldCount - 1
                        Dim name = rd.GetName(i)
                        Dim n = 1
                        While dt.Columns.Contains(name)
                            name = rd.GetName(i) & "_" & n
                            n += 1
                        End While
                        dt.Columns.Add(name, rd.GetFieldType(i))
                    Next
                    Dim values(rd.FieldCount - 1) As Object
                    While rd.Read()
                        rd.GetValues(values)
                        dt.Rows.Add(values)
                    End While
                    Return dt
                End Using
            End Using
        End Function

        Friend Function Execute(sql As String, ParamArray args() As Object) As Integer
            Using cn As New NpgsqlConnection(ConnectionString)
                cn.Open()
                Using cmd = MakeCommand(cn, sql, args)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ' Creates the ERP's tables from erp-schema.sql where absent (and the database itself if it is missing).
        Friend Sub EnsureSchema()
            SyncLock SchemaDone
                If SchemaDone.Contains(ConnectionString) Then Return
                Dim csb As New NpgsqlConnectionStringBuilder(ConnectionString)
                Dim db = csb.Database
                csb.Database = "postgres"
                Using cn As New NpgsqlConnection(csb.ConnectionString)
                    cn.Open()
                    Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @p0", cn)
                        cmd.Parameters.AddWithValue("p0", db)
                        If cmd.ExecuteScalar() Is Nothing Then
                            Using create As New NpgsqlCommand("CREATE DATABASE """ & db.Replace("""", """""") & """", cn)
                                create.ExecuteNonQuery()
                            End Using
                        End If
                    End Using
                End Using
                Dim file = Path.Combine(Path.GetDirectoryName(GetType(StandInDb).Assembly.Location), "erp-schema.sql")
                Execute(System.IO.File.ReadAllText(file))
                SchemaDone.Add(ConnectionString)
            End SyncLock
        End Sub

        ' USERID of CurrentUser in OUSR (0 when absent).
        Friend Function CurrentUserId() As Integer
            Dim dt = Query("SELECT ""USERID"" FROM ""OUSR"" WHERE ""USER_CODE"" = @p0", CurrentUser)
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0)(0))
        End Function

        ' Double-quoted identifier.
        Friend Function Q(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ' Column names and PostgreSQL data types of a table ("" when the table does not exist).
        Friend Function TableColumns(table As String) As Dictionary(Of String, String)
            Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each r As DataRow In Query("SELECT column_name, data_type FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0 ORDER BY ordinal_position", table).Rows
                cols(CStr(r(0))) = CStr(r(1))
            Next
            Return cols
        End Function

        Private Function MakeCommand(cn As NpgsqlConnection, sql As String, args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, cn)
            If args IsNot Nothing Then
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
                Next
            End If
            Return cmd
        End Function

    End Module

End Namespace
