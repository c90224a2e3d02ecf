' Stand-in for the ERP's DI API: UserFieldsMD, adding user fields "U_<Name>" on PostgreSQL and recording them in CUFD/UFD1.
Imports Npgsql

Namespace SAPbobsCOM

    ' The add-on casts GetBusinessObject(oUserFields) to this interface and assigns it to UserFieldsMD variables.
    Public Interface IUserFieldsMD
    End Interface

    Public Class UserFieldsMD
        Implements IUserFieldsMD

        Private ReadOnly _company As Company

        Public Property TableName As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property Size As Integer
        Public Property EditSize As Integer
        Public Property DefaultValue As String = ""
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property LinkedTable As String = ""
        Public ReadOnly Property ValidValues As New ValidValuesMD()

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' Adds column "U_<Name>" to the table (on a sales document table: to every table of its kind, as the ERP
        ' shares document fields) and records it in CUFD, its valid values in UFD1. 0 when done, otherwise non-zero
        ' with the company's last error set (e.g. the field exists already).
        Public Function Add() As Integer
            If String.IsNullOrEmpty(TableName) OrElse String.IsNullOrEmpty(Name) Then Return _company.Fail(-1401, "Table name or field name is missing")
            If TableName.StartsWith("@") Then
                If StandInDb.Query("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", TableName.Substring(1)).Rows.Count = 0 Then
                    Return _company.Fail(-1402, "User table '" & TableName & "' is not defined (OUTB)")
                End If
            End If
            If StandInDb.TableColumns(TableName).Count = 0 Then Return _company.Fail(-1403, "Table '" & TableName & "' does not exist")
            If StandInDb.Query("SELECT 1 FROM ""CUFD"" WHERE ""TableID"" = @p0 AND ""AliasID"" = @p1", TableName, Name).Rows.Count > 0 OrElse
               StandInDb.TableColumns(TableName).ContainsKey("U_" & Name) Then
                Return _company.Fail(-1404, "Field 'U_" & Name & "' already exists in table '" & TableName & "'")
            End If
            If LinkedTable <> "" AndAlso StandInDb.Query("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", LinkedTable).Rows.Count = 0 Then
                Return _company.Fail(-1405, "Linked table '" & LinkedTable & "' is not a user table (OUTB)")
            End If

            Dim colType As String, typeId As String
            Select Case Type
                Case BoFieldTypes.db_Numeric : colType = "integer" : typeId = "N"
                Case BoFieldTypes.db_Float : colType = "numeric(19,6)" : typeId = "B"
                Case BoFieldTypes.db_Date : colType = "date" : typeId = "D"
                ' Any other type, db_Memo included, becomes a varchar of Size, else EditSize, else
                ' 254 characters; the DI API creates memo fields as text without that length
                ' limit.
                Case Else
                    colType = "varchar(" & If(Size > 0, Size, If(EditSize > 0, EditSize, 254)) & ")" : typeId = "A"
            End Select
            Dim colDef = StandInDb.Q("U_" & Name) & " " & colType
            If DefaultValue <> "" Then colDef &= " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"

            Dim sql As New System.Text.StringBuilder()
            Dim args As New List(Of Object) From {Name, Description, typeId, SubTypeCode(SubType), If(Size > 0, Size, EditSize),
                                                  DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable}
            For Each table In FamilyOf(TableName)
                Dim t = args.Count
                args.Add(table)
                sql.Append("ALTER TABLE " & StandInDb.Q(table) & " ADD COLUMN " & colDef & "; ")
                sql.Append("INSERT INTO ""CUFD"" (""TableID"", ""FieldID"", ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"") " &
                           "SELECT @p" & t & ", COALESCE(MAX(""FieldID""), -1) + 1, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7 FROM ""CUFD"" WHERE ""TableID"" = @p" & t & "; ")
                Dim index = 0
                For Each vv In ValidValues.Lines
                    If vv(0) = "" Then Continue For
                    sql.Append("INSERT INTO ""UFD1"" (""TableID"", ""FieldID"", ""IndexID"", ""FldValue"", ""Descr"") SELECT @p" & t & ", ""FieldID"", " & index &
                               ", @p" & args.Count & ", @p" & (args.Count + 1) & " FROM ""CUFD"" WHERE ""TableID"" = @p" & t & " AND ""AliasID"" = @p0; ")
                    args.Add(vv(0))
                    args.Add(vv(1))
                    index += 1
                Next
            Next
            Try
                StandInDb.Execute(sql.ToString(), args.ToArray())
            Catch ex As NpgsqlException
                Return _company.Fail(-1406, "Field 'U_" & Name & "' of '" & TableName & "': " & ex.Message)
            End Try
            Return 0
        End Function

        ' Drops column "U_<Name>" (from every table of a sales document kind) and its CUFD/UFD1 records.
        Public Function Remove() As Integer
            ' Removal goes by TableName and Name as set, with no GetByKey needed; the DI API's
            ' UserFieldsMD removes the field it loaded with GetByKey(table, field number).
            If StandInDb.Query("SELECT 1 FROM ""CUFD"" WHERE ""TableID"" = @p0 AND ""AliasID"" = @p1", TableName, Name).Rows.Count = 0 Then
                Return _company.Fail(-1407, "Field 'U_" & Name & "' is not defined for table '" & TableName & "'")
            End If
            Dim sql As New System.Text.StringBuilder()
            Dim args As New List(Of Object) From {Name}
            For Each table In FamilyOf(TableName)
                Dim t = args.Count
                args.Add(table)
                sql.Append("ALTER TABLE " & StandInDb.Q(table) & " DROP COLUMN IF EXISTS " & StandInDb.Q("U_" & Name) & "; ")
                sql.Append("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p" & t & " AND ""FieldID"" IN (SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = @p" & t & " AND ""AliasID"" = @p0); ")
                sql.Append("DELETE FROM ""CUFD"" WHERE ""TableID"" = @p" & t & " AND ""AliasID"" = @p0; ")
            Next
            Try
                StandInDb.Execute(sql.ToString(), args.ToArray())
            Catch ex As NpgsqlException
                Return _company.Fail(-1408, "Field 'U_" & Name & "' of '" & TableName & "': " & ex.Message)
            End Try
            Return 0
        End Function

        Private Shared ReadOnly DocumentKinds As String() = {"QUT", "RDR", "DLN", "RDN", "INV", "RIN", "DPI", "DRF", "RRR"}

        ' The table itself, or for a sales document table (O*, *1, *3, *12) every existing table of the same kind.
        Private Shared Function FamilyOf(table As String) As List(Of String)
            Dim result As New List(Of String)
            For Each kind In DocumentKinds
                Dim pattern As String = Nothing
                If table = "O" & kind Then pattern = "O{0}"
                If table = kind & "1" Then pattern = "{0}1"
                If table = kind & "3" Then pattern = "{0}3"
                If table = kind & "12" Then pattern = "{0}12"
                If pattern IsNot Nothing Then
                    For Each k In DocumentKinds
                        Dim name = String.Format(pattern, k)
                        If StandInDb.TableColumns(name).Count > 0 Then result.Add(name)
                    Next
                    Return result
                End If
            Next
            result.Add(table)
            Return result
        End Function

        Private Shared Function SubTypeCode(s As BoFldSubTypes) As String
            Select Case s
                Case BoFldSubTypes.st_Percentage : Return "%"
                Case BoFldSubTypes.st_Price : Return "P"
                Case BoFldSubTypes.st_Quantity : Return "Q"
                Case BoFldSubTypes.st_Rate : Return "R"
                Case BoFldSubTypes.st_Sum : Return "S"
                Case Else : Return ""
            End Select
        End Function

    End Class

    ' The valid values of a user field: Value/Description fill the current line, Add starts the next one.
    Public Class ValidValuesMD
        Friend ReadOnly Lines As New List(Of String()) From {New String() {"", ""}}
        Private _current As Integer

        Public Property Value As String
            Get
                Return Lines(_current)(0)
            End Get
            Set(v As String)
                Lines(_current)(0) = v
            End Set
        End Property

        Public Property Description As String
            Get
                Return Lines(_current)(1)
            End Get
            Set(v As String)
                Lines(_current)(1) = v
            End Set
        End Property

        Public Sub Add()
            Lines.Add(New String() {"", ""})
            _current = Lines.Count - 1
        End Sub
    End Class

End Namespace
