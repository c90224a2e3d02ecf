' Stand-in for the ERP's DI API: Recordset, running the add-on's query texts on PostgreSQL.
Imports System.Data

Namespace SAPbobsCOM

    Public Class Recordset
        Private ReadOnly _company As Company
        Private _rows As New DataTable()
        Private _pos As Integer

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' A recordset over rows the stand-in computed itself (SBObob).
        Friend Sub New(company As Company, rows As DataTable)
            _company = company
            _rows = rows
        End Sub

        ' Runs the text; a failing statement throws with PostgreSQL's message (and sets the company's last error).
        Public Sub DoQuery(queryStr As String)
            Try
                _rows = StandInDb.Query(queryStr)
            Catch ex As Npgsql.NpgsqlException
                _rows = New DataTable()
                Throw _company.FailEx(-1001, ex.Message)
            End Try
            _pos = 0
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return _pos >= _rows.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            _pos = 0
        End Sub

        Public Sub MoveNext()
            If _pos < _rows.Rows.Count Then _pos += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property Rows As DataTable
            Get
                Return _rows
            End Get
        End Property

        Friend ReadOnly Property Position As Integer
            Get
                Return _pos
            End Get
        End Property
    End Class

    ' The columns of the recordset's current row.
    Public Class Fields
        Private ReadOnly _rs As Recordset

        Friend Sub New(rs As Recordset)
            _rs = rs
        End Sub

        ' By position (Integer) or by column name.
        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                Dim cols = _rs.Rows.Columns
                Dim col As DataColumn = Nothing
                If TypeOf index Is String Then
                    col = cols(CStr(index))
                    If col Is Nothing Then
                        For Each c As DataColumn In cols
                            If String.Equals(c.ColumnName, CStr(index), StringComparison.OrdinalIgnoreCase) Then col = c : Exit For
                        Next
                    End If
                    If col Is Nothing Then Throw New ArgumentException("Recordset has no field '" & CStr(index) & "'")
                Else
                    Dim i = CInt(index)
                    If i < 0 OrElse i >= cols.Count Then Throw New ArgumentOutOfRangeException("index", "Recordset has no field " & i)
                    col = cols(i)
                End If
                Return New Field(col, If(_rs.EoF, Nothing, _rs.Rows.Rows(_rs.Position)))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly _col As DataColumn
        Private ReadOnly _row As DataRow

        Friend Sub New(col As DataColumn, row As DataRow)
            _col = col
            _row = row
        End Sub

        ' The column's value in the current row: NULL reads as "" (text), 0 (numbers) or 1899-12-30 (dates);
        ' integers read as Integer, decimals as Double. Past the last row it reads as NULL.
        Public ReadOnly Property Value As Object
            Get
                Dim t = _col.DataType
                Dim v = If(_row Is Nothing, DBNull.Value, _row(_col))
                If IsDBNull(v) Then
                    If t Is GetType(DateTime) Then Return New DateTime(1899, 12, 30)
                    If t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) Then Return 0.0R
                    If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) Then Return 0
                    If t Is GetType(Boolean) Then Return False
                    Return ""
                End If
                If TypeOf v Is Long AndAlso CLng(v) <= Integer.MaxValue AndAlso CLng(v) >= Integer.MinValue Then Return CInt(v)
                If TypeOf v Is Short Then Return CInt(v)
                If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
                Return v
            End Get
        End Property
    End Class

End Namespace
