' Stand-in for the ERP's DI API: UserTable, the rows (Code, Name) of a user table "@NAME".
Imports Npgsql

Namespace SAPbobsCOM

    Public Class UserTable
        Private ReadOnly _company As Company
        Private ReadOnly _table As String

        Public Property Code As String = ""
        Public Property Name As String = ""

        Friend Sub New(company As Company, tableName As String)
            _company = company
            _table = "@" & tableName
        End Sub

        ' Loads the row with the code; False when there is none.
        Public Function GetByKey(rowCode As String) As Boolean
            Dim dt = StandInDb.Query("SELECT ""Code"", ""Name"" FROM " & StandInDb.Q(_table) & " WHERE ""Code"" = @p0", rowCode)
            If dt.Rows.Count = 0 Then Return False
            Code = CStr(dt.Rows(0)(0))
            Name = If(IsDBNull(dt.Rows(0)(1)), "", CStr(dt.Rows(0)(1)))
            Return True
        End Function

        ' Inserts a row with Code and Name; 0 when done, otherwise non-zero with the company's last error set
        ' (e.g. the code exists already).
        Public Function Add() As Integer
            Try
                StandInDb.Execute("INSERT INTO " & StandInDb.Q(_table) & " (""Code"", ""Name"") VALUES (@p0, @p1)", Code, Name)
            Catch ex As NpgsqlException
                Return _company.Fail(-1601, "Table '" & _table & "', code '" & Code & "': " & ex.Message)
            End Try
            Return 0
        End Function
    End Class

End Namespace
