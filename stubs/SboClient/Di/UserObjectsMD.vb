' Stand-in for the ERP's DI API: UserObjectsMD, registering user-defined objects in OUDO and their child tables in UDO1.
Imports Npgsql

Namespace SAPbobsCOM

    ''' <summary>
    ''' Only GetByKey, Add and Update are offered, with the properties below; the DI API's
    ''' UserObjectsMD also has Remove and settings such as find and form columns.
    ''' </summary>
    Public Class UserObjectsMD
        Private ReadOnly _company As Company
        Private _loaded As Boolean

        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property TableName As String = ""
        Public Property ObjectType As BoUDOObjType = BoUDOObjType.boud_MasterData
        Public Property CanCancel As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanClose As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanCreateDefaultForm As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanDelete As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanFind As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanLog As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanYearTransfer As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property ChildTables As New UserObjectMD_ChildTables()

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' Loads the registered object from OUDO and its child tables from UDO1; False when there is none.
        Public Function GetByKey(udoCode As String) As Boolean
            Dim dt = StandInDb.Query("SELECT ""Code"", ""Name"", ""TableName"", ""ObjectType"", ""CanCancel"", ""CanClose"", ""CanDefForm"", ""CanDelete"", " &
                                     """CanFind"", ""CanLog"", ""CanYrTrns"" FROM ""OUDO"" WHERE ""Code"" = @p0", udoCode)
            If dt.Rows.Count = 0 Then Return False
            Dim r = dt.Rows(0)
            Code = CStr(r(0)) : Name = CStr(r(1)) : TableName = CStr(r(2)) : ObjectType = CType(CInt(r(3)), BoUDOObjType)
            CanCancel = YesNo(r(4)) : CanClose = YesNo(r(5)) : CanCreateDefaultForm = YesNo(r(6)) : CanDelete = YesNo(r(7))
            CanFind = YesNo(r(8)) : CanLog = YesNo(r(9)) : CanYearTransfer = YesNo(r(10))
            ChildTables.Lines.Clear()
            For Each c As System.Data.DataRow In StandInDb.Query("SELECT ""TableName"" FROM ""UDO1"" WHERE ""Code"" = @p0 ORDER BY ""SonNum""", udoCode).Rows
                ChildTables.Lines.Add(CStr(c(0)))
            Next
            ChildTables.SetCurrentLine(0)
            _loaded = True
            Return True
        End Function

        ' Registers the object; 0 when done, otherwise non-zero with the company's last error set
        ' (e.g. the code is registered already, or a table is not a user table).
        Public Function Add() As Integer
            If String.IsNullOrEmpty(Code) Then Return _company.Fail(-1501, "Object code is missing")
            If StandInDb.Query("SELECT 1 FROM ""OUDO"" WHERE ""Code"" = @p0", Code).Rows.Count > 0 Then
                Return _company.Fail(-1502, "User-defined object '" & Code & "' already exists (OUDO)")
            End If
            Return Save("INSERT INTO ""OUDO"" (""Code"", ""Name"", ""TableName"", ""ObjectType"", ""CanCancel"", ""CanClose"", ""CanDefForm"", ""CanDelete"", " &
                        """CanFind"", ""CanLog"", ""CanYrTrns"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10); ")
        End Function

        ' Rewrites the object loaded by GetByKey (its properties and its child table list).
        Public Function Update() As Integer
            If Not _loaded Then Return _company.Fail(-1503, "No user-defined object loaded (GetByKey) to update")
            Return Save("UPDATE ""OUDO"" SET ""Name"" = @p1, ""TableName"" = @p2, ""ObjectType"" = @p3, ""CanCancel"" = @p4, ""CanClose"" = @p5, " &
                        """CanDefForm"" = @p6, ""CanDelete"" = @p7, ""CanFind"" = @p8, ""CanLog"" = @p9, ""CanYrTrns"" = @p10 WHERE ""Code"" = @p0; " &
                        "DELETE FROM ""UDO1"" WHERE ""Code"" = @p0; ")
        End Function

        Private Function Save(headSql As String) As Integer
            Dim children = ChildTables.Lines.Where(Function(t) t <> "").ToList()
            For Each t In {TableName}.Concat(children)
                If StandInDb.Query("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", t).Rows.Count = 0 Then
                    Return _company.Fail(-1504, "Table '" & t & "' of object '" & Code & "' is not a user table (OUTB)")
                End If
            Next
            Dim args As New List(Of Object) From {Code, Name, TableName, CInt(ObjectType), YN(CanCancel), YN(CanClose), YN(CanCreateDefaultForm),
                                                  YN(CanDelete), YN(CanFind), YN(CanLog), YN(CanYearTransfer)}
            Dim sql As New System.Text.StringBuilder(headSql)
            For i = 0 To children.Count - 1
                sql.Append("INSERT INTO ""UDO1"" (""Code"", ""SonNum"", ""TableName"") VALUES (@p0, " & (i + 1) & ", @p" & args.Count & "); ")
                args.Add(children(i))
            Next
            Try
                StandInDb.Execute(sql.ToString(), args.ToArray())
            Catch ex As NpgsqlException
                Return _company.Fail(-1505, "User-defined object '" & Code & "': " & ex.Message)
            End Try
            Return 0
        End Function

        Private Shared Function YN(v As BoYesNoEnum) As String
            Return If(v = BoYesNoEnum.tYES, "Y", "N")
        End Function

        Private Shared Function YesNo(v As Object) As BoYesNoEnum
            Return If(Not IsDBNull(v) AndAlso CStr(v) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        End Function

    End Class

    ' The child tables of a user-defined object: TableName is that of the current line, Add starts a new line.
    Public Class UserObjectMD_ChildTables
        Friend ReadOnly Lines As New List(Of String)
        Private _current As Integer

        ' Number of lines (a line without a table name counts once it was started with Add).
        Public ReadOnly Property Count As Integer
            Get
                Return Lines.Count
            End Get
        End Property

        Public Property TableName As String
            Get
                Return If(_current < Lines.Count, Lines(_current), "")
            End Get
            Set(v As String)
                If Lines.Count = 0 Then Lines.Add("")
                Lines(_current) = v
            End Set
        End Property

        Public Sub Add()
            If Lines.Count = 0 Then Lines.Add("")
            Lines.Add("")
            _current = Lines.Count - 1
        End Sub

        Public Sub SetCurrentLine(line As Integer)
            _current = line
        End Sub
    End Class

End Namespace
