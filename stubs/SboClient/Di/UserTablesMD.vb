' Stand-in for the ERP's DI API: UserTablesMD, creating user tables "@NAME" on PostgreSQL and recording them in OUTB.
Imports Npgsql

Namespace SAPbobsCOM

    Public Class UserTablesMD
        Private ReadOnly _company As Company

        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' Loads the definition of the user table named (without "@") from OUTB; False when there is none.
        Public Function GetByKey(name As String) As Boolean
            Dim dt = StandInDb.Query("SELECT ""TableName"", ""Descr"", ""ObjectType"" FROM ""OUTB"" WHERE ""TableName"" = @p0", name)
            If dt.Rows.Count = 0 Then Return False
            TableName = CStr(dt.Rows(0)(0))
            TableDescription = If(IsDBNull(dt.Rows(0)(1)), "", CStr(dt.Rows(0)(1)))
            TableType = CType(CInt(dt.Rows(0)(2)), BoUTBTableType)
            Return True
        End Function

        ' Creates "@TableName" with the columns of its table type and records it in OUTB; 0 when done,
        ' otherwise non-zero with the company's last error set (e.g. the table exists already).
        Public Function Add() As Integer
            If String.IsNullOrEmpty(TableName) Then Return _company.Fail(-1301, "Table name is missing")
            If StandInDb.Query("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", TableName).Rows.Count > 0 Then
                Return _company.Fail(-1302, "User table '" & TableName & "' already exists (OUTB)")
            End If
            Dim sql = "CREATE TABLE " & StandInDb.Q("@" & TableName) & " (" & Layout(TableType) & "); " &
                      "INSERT INTO ""OUTB"" (""TableName"", ""Descr"", ""ObjectType"") VALUES (@p0, @p1, @p2)"
            Try
                StandInDb.Execute(sql, TableName, TableDescription, CInt(TableType))
            Catch ex As NpgsqlException
                Return _company.Fail(-1303, "User table '" & TableName & "': " & ex.Message)
            End Try
            Return 0
        End Function

        ' The stand-in's column layout of each table type.
        Friend Shared Function Layout(type As BoUTBTableType) As String
            Select Case type
                Case BoUTBTableType.bott_MasterData
                    Return """Code"" varchar(50) PRIMARY KEY, ""Name"" varchar(100), ""DocEntry"" integer, ""Canceled"" varchar(1) DEFAULT 'N', " &
                           """Object"" varchar(20), ""LogInst"" integer, ""UserSign"" integer, ""CreateDate"" date, ""UpdateDate"" date"
                Case BoUTBTableType.bott_MasterDataLines
                    Return """Code"" varchar(50) NOT NULL, ""LineId"" integer NOT NULL, ""Object"" varchar(20), ""LogInst"" integer, " &
                           "PRIMARY KEY (""Code"", ""LineId"")"
                Case BoUTBTableType.bott_Document
                    Return """DocEntry"" integer PRIMARY KEY, ""DocNum"" integer, ""Code"" varchar(50) UNIQUE, ""Name"" varchar(100), " &
                           """Canceled"" varchar(1) DEFAULT 'N', ""Status"" varchar(1) DEFAULT 'O', ""Object"" varchar(20), ""LogInst"" integer, " &
                           """UserSign"" integer, ""CreateDate"" date, ""UpdateDate"" date"
                Case BoUTBTableType.bott_DocumentLines
                    Return """DocEntry"" integer, ""LineId"" integer NOT NULL, ""VisOrder"" integer, ""Object"" varchar(20), " &
                           """LogInst"" integer"
                Case Else
                    Return """Code"" varchar(50) PRIMARY KEY, ""Name"" varchar(100)"
            End Select
        End Function

    End Class

End Namespace
