' Stand-in for the ERP's DI API: GeneralService of a user-defined object, adding, reading and updating rows of its
' main table by "Code".
Imports System.Data
Imports System.Globalization
Imports Npgsql

Namespace SAPbobsCOM

    Public Class GeneralService
        Private ReadOnly _company As Company
        Private ReadOnly _udoCode As String
        Private ReadOnly _table As String

        Friend Sub New(company As Company, udoCode As String, table As String)
            _company = company
            _udoCode = udoCode
            _table = table
        End Sub

        Public Function GetDataInterface(kind As GeneralServiceDataInterfaces) As Object
            If kind = GeneralServiceDataInterfaces.gsGeneralDataParams Then Return New GeneralDataParams()
            Return New GeneralData(_company, StandInDb.TableColumns(_table))
        End Function

        ' Inserts the row into the object's main table; a missing or existing Code fails (throws).
        Public Sub Add(data As GeneralData)
            ' Unlike the DI API, whose GeneralService.Add returns a GeneralDataParams holding the
            ' new record's key, this stub's Add returns nothing, so the caller must keep the Code
            ' it set.
            Dim code = If(data.Values.ContainsKey("Code"), CStr(data.Values("Code")), "")
            If code = "" Then Throw _company.FailEx(-1701, _udoCode & ": Code is missing")
            If Exists(code) Then Throw _company.FailEx(-1702, _udoCode & ": a record with Code '" & code & "' already exists in " & _table)
            Dim cols = data.Columns
            Dim values As New Dictionary(Of String, Object)(data.Values, StringComparer.OrdinalIgnoreCase)
            If cols.ContainsKey("DocEntry") AndAlso Not values.ContainsKey("DocEntry") Then
                values("DocEntry") = CInt(StandInDb.Query("SELECT COALESCE(MAX(""DocEntry""), 0) + 1 FROM " & StandInDb.Q(_table)).Rows(0)(0))
            End If
            If cols.ContainsKey("DocNum") AndAlso Not values.ContainsKey("DocNum") AndAlso values.ContainsKey("DocEntry") Then values("DocNum") = values("DocEntry")
            If cols.ContainsKey("Object") AndAlso Not values.ContainsKey("Object") Then values("Object") = _udoCode
            If cols.ContainsKey("UserSign") AndAlso Not values.ContainsKey("UserSign") Then values("UserSign") = StandInDb.CurrentUserId()
            If cols.ContainsKey("CreateDate") AndAlso Not values.ContainsKey("CreateDate") Then values("CreateDate") = DateTime.Today
            Dim names = values.Keys.ToList()
            Dim sql = "INSERT INTO " & StandInDb.Q(_table) & " (" & String.Join(", ", names.Select(Function(n) StandInDb.Q(n))) & ") VALUES (" &
                      String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
            Run(sql, names.Select(Function(n) ToColumn(values(n), cols(n))).ToArray())
        End Sub

        ' The row whose Code is the parameter's; throws when there is none.
        Public Function GetByParams(params As GeneralDataParams) As GeneralData
            Dim code = If(params.Values.ContainsKey("Code"), CStr(params.Values("Code")), "")
            Dim dt = StandInDb.Query("SELECT * FROM " & StandInDb.Q(_table) & " WHERE ""Code"" = @p0", code)
            If dt.Rows.Count = 0 Then Throw _company.FailEx(-1703, _udoCode & ": no record with Code '" & code & "' in " & _table)
            Dim data As New GeneralData(_company, StandInDb.TableColumns(_table))
            For Each c As DataColumn In dt.Columns
                data.Values(c.ColumnName) = dt.Rows(0)(c)
            Next
            data.LoadedCode = code
            Return data
        End Function

        ' Writes the properties back to the row read by GetByParams (or, for fresh data, the row with its Code).
        Public Sub Update(data As GeneralData)
            Dim code = If(data.LoadedCode, If(data.Values.ContainsKey("Code"), CStr(data.Values("Code")), ""))
            If Not Exists(code) Then Throw _company.FailEx(-1704, _udoCode & ": no record with Code '" & code & "' in " & _table)
            Dim cols = data.Columns
            Dim values As New Dictionary(Of String, Object)(data.Values, StringComparer.OrdinalIgnoreCase)
            If cols.ContainsKey("UpdateDate") Then values("UpdateDate") = DateTime.Today
            Dim names = values.Keys.ToList()
            Dim args = names.Select(Function(n) ToColumn(values(n), cols(n))).ToList()
            args.Add(code)
            Dim sql = "UPDATE " & StandInDb.Q(_table) & " SET " & String.Join(", ", names.Select(Function(n, i) StandInDb.Q(n) & " = @p" & i)) &
                      " WHERE ""Code"" = @p" & names.Count
            Run(sql, args.ToArray())
        End Sub

        Private Function Exists(code As String) As Boolean
            Return StandInDb.Query("SELECT 1 FROM " & StandInDb.Q(_table) & " WHERE ""Code"" = @p0", code).Rows.Count > 0
        End Function

        Private Sub Run(sql As String, args() As Object)
            Try
                StandInDb.Execute(sql, args)
            Catch ex As NpgsqlException
                Throw _company.FailEx(-1705, _udoCode & ": " & ex.Message)
            End Try
        End Sub

        ' A property value (mostly text from the add-on) as the column's type; "" is NULL for non-text columns.
        Private Function ToColumn(v As Object, dataType As String) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Dim textual = dataType.StartsWith("character") OrElse dataType = "text"
            If textual Then Return CStr(v)
            If Not TypeOf v Is String Then Return v
            Dim s = CStr(v).Trim()
            If s = "" Then Return DBNull.Value
            Try
                Select Case dataType
                    Case "integer", "smallint", "bigint" : Return CInt(Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture))
                    Case "numeric", "double precision", "real" : Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture)
                    Case "date" : Return DateTime.Parse(s, CultureInfo.InvariantCulture).Date
                    Case Else
                        If dataType.StartsWith("timestamp") Then Return DateTime.Parse(s, CultureInfo.InvariantCulture)
                        Return s
                End Select
            Catch ex As FormatException
                Throw _company.FailEx(-1706, _udoCode & ": '" & s & "' is no value for a " & dataType & " field")
            End Try
        End Function

    End Class

    ' The properties (columns) of one row of a user-defined object's main table.
    Public Class GeneralData
        Private ReadOnly _company As Company
        Friend ReadOnly Columns As Dictionary(Of String, String)
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend LoadedCode As String

        Friend Sub New(company As Company, columns As Dictionary(Of String, String))
            _company = company
            Me.Columns = columns
        End Sub

        ' Sets a column's value; a name that is no column of the table fails (throws).
        Public Sub SetProperty(name As String, value As Object)
            ' Unlike the DI API's GeneralData, which can also read values back with GetProperty
            ' and reach child tables through Child, this stub's GeneralData can only set values.
            If Not Columns.ContainsKey(name) Then Throw _company.FailEx(-1707, "Invalid field name '" & name & "'")
            Values(name) = value
        End Sub
    End Class

    ' The key of the row GetByParams reads ("Code").
    Public Class GeneralDataParams
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(name As String, value As Object)
            Values(name) = value
        End Sub
    End Class

End Namespace
