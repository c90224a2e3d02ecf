' Client stand-in (UI API): a form's data sources - data tables, DB data sources (rows of a company table)
' and user data sources - held in memory; queries run on the company database through StandInDb.
Imports System.Globalization
Imports System.Xml

Namespace SAPbouiCOM

    Public Class DataSources
        Friend Sub New(form As Form)
            DataTables = New DataTables()
            DBDataSources = New DBDataSources()
            UserDataSources = New UserDataSources()
        End Sub

        Public ReadOnly Property DataTables As DataTables
        Public ReadOnly Property DBDataSources As DBDataSources
        Public ReadOnly Property UserDataSources As UserDataSources
    End Class

    Public Class DataTables
        Inherits KeyedList(Of DataTable)

        Public Function Add(uid As String) As DataTable
            Return AddUnique(uid, "DataTables.Add: data table " & uid & " already exists", Function() New DataTable(uid))
        End Function

        Protected Overrides Function KeyOf(x As DataTable) As String
            Return x.UniqueID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "DataTables.Item: no data table " & key
        End Function
    End Class

    ''' <summary>A table of typed columns and rows (values: String, Integer, Double, Date by column type).</summary>
    Public Class DataTable
        Friend ReadOnly Cols As New List(Of DataColumn)
        Friend ReadOnly Data As New List(Of Object())

        Friend Sub New(uid As String)
            UniqueID = uid
            Columns = New DataColumns(Me)
            Rows = New DataRows(Me)
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Columns As DataColumns
        Public ReadOnly Property Rows As DataRows

        ''' <summary>Removes all columns and rows.</summary>
        Public Sub Clear()
            Using UiGate.Hold()
                Cols.Clear()
                Data.Clear()
            End Using
        End Sub

        Public Function GetValue(column As Object, rowIndex As Object) As Object
            Using UiGate.Hold()
                Return Data(CheckRow(rowIndex))(ColumnIndex(column))
            End Using
        End Function

        Public Sub SetValue(column As Object, rowIndex As Object, value As Object)
            Using UiGate.Hold()
                Dim c = ColumnIndex(column)
                Data(CheckRow(rowIndex))(c) = Convert(Cols(c).Type, value)
            End Using
        End Sub

        ''' <summary>Takes the other table's columns and rows (a copy).</summary>
        Public Sub CopyFrom(source As DataTable)
            Using UiGate.Hold()
                Clear()
                For Each c In source.Cols
                    Cols.Add(New DataColumn(c.Name, c.Type, c.MaxLength))
                Next
                For Each r In source.Data
                    Data.Add(CType(r.Clone(), Object()))
                Next
            End Using
        End Sub

        ''' <summary>Runs the statement on the company database; the table takes its columns and rows.</summary>
        Public Sub ExecuteQuery(sql As String)
            Dim t = SAPbobsCOM.StandInDb.Query(sql)
            Using UiGate.Hold()
                Fill(t)
            End Using
        End Sub

        ''' <summary>Takes the columns and rows of a query's result.</summary>
        Friend Sub Fill(t As System.Data.DataTable)
            Clear()
            For Each dc As System.Data.DataColumn In t.Columns
                Dim ft As BoFieldsType
                Select Case System.Type.GetTypeCode(dc.DataType)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte : ft = BoFieldsType.ft_Integer
                    Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : ft = BoFieldsType.ft_Float
                    Case TypeCode.DateTime : ft = BoFieldsType.ft_Date
                    Case Else : ft = BoFieldsType.ft_AlphaNumeric
                End Select
                Columns.Add(dc.ColumnName, ft, 254)
            Next
            For Each r As System.Data.DataRow In t.Rows
                Dim vals(Cols.Count - 1) As Object
                For i = 0 To Cols.Count - 1
                    vals(i) = Convert(Cols(i).Type, r(i))
                Next
                Data.Add(vals)
            Next
        End Sub

        ''' <summary>&lt;DataTable Uid&gt;&lt;Columns&gt;&lt;Column Uid Type MaxLength/&gt;…&lt;/Columns&gt;&lt;Rows&gt;&lt;Row&gt;
        ''' &lt;Cells&gt;&lt;Cell&gt;&lt;ColumnUid/&gt;&lt;Value/&gt;&lt;/Cell&gt;…&lt;/Cells&gt;&lt;/Row&gt;…&lt;/Rows&gt;&lt;/DataTable&gt;; dates as yyyyMMdd.</summary>
        Public Function GetAsXML() As String
            Using UiGate.Hold()
                Return AsXml()
            End Using
        End Function

        Private Function AsXml() As String
            Dim doc As New XmlDocument()
            Dim root = CType(doc.AppendChild(doc.CreateElement("DataTable")), XmlElement)
            root.SetAttribute("Uid", UniqueID)
            Dim cs = root.AppendChild(doc.CreateElement("Columns"))
            For Each c In Cols
                Dim e = CType(cs.AppendChild(doc.CreateElement("Column")), XmlElement)
                e.SetAttribute("Uid", c.Name)
                e.SetAttribute("Type", c.Type.ToString())
                e.SetAttribute("MaxLength", c.MaxLength.ToString())
            Next
            Dim rs = root.AppendChild(doc.CreateElement("Rows"))
            For Each r In Data
                Dim row = rs.AppendChild(doc.CreateElement("Row")).AppendChild(doc.CreateElement("Cells"))
                For i = 0 To Cols.Count - 1
                    Dim cell = row.AppendChild(doc.CreateElement("Cell"))
                    cell.AppendChild(doc.CreateElement("ColumnUid")).InnerText = Cols(i).Name
                    cell.AppendChild(doc.CreateElement("Value")).InnerText = AsText(r(i))
                Next
            Next
            Return doc.OuterXml
        End Function

        Friend Function ColumnIndex(column As Object) As Integer
            If TypeOf column Is String Then
                Dim i = Cols.FindIndex(Function(c) c.Name = CStr(column))
                If i < 0 Then Throw New ArgumentException("DataTable " & UniqueID & ": no column " & CStr(column))
                Return i
            End If
            Dim n = CInt(column)
            If n < 0 OrElse n >= Cols.Count Then Throw New ArgumentOutOfRangeException("column", "DataTable " & UniqueID & ": no column " & n)
            Return n
        End Function

        Private Function CheckRow(rowIndex As Object) As Integer
            Dim r = CInt(rowIndex)
            If r < 0 OrElse r >= Data.Count Then Throw New ArgumentOutOfRangeException("rowIndex", "DataTable " & UniqueID & ": no row " & r)
            Return r
        End Function

        Friend Shared Function DefaultValue(t As BoFieldsType) As Object
            Select Case t
                Case BoFieldsType.ft_Integer : Return 0
                Case BoFieldsType.ft_Float : Return 0.0
                Case BoFieldsType.ft_Date : Return Nothing
                Case Else : Return ""
            End Select
        End Function

        Friend Shared Function Convert(t As BoFieldsType, value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DefaultValue(t)
            Select Case t
                Case BoFieldsType.ft_Integer
                    If TypeOf value Is String AndAlso CStr(value).Trim() = "" Then Return 0
                    Return CInt(value)
                Case BoFieldsType.ft_Float
                    If TypeOf value Is String Then
                        If CStr(value).Trim() = "" Then Return 0.0
                        Return Double.Parse(CStr(value), CultureInfo.InvariantCulture)
                    End If
                    Return CDbl(value)
                Case BoFieldsType.ft_Date
                    If TypeOf value Is Date Then Return value
                    Dim s = CStr(value).Trim()
                    If s = "" Then Return Nothing
                    Dim d As Date
                    If Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    Return Date.Parse(s, CultureInfo.InvariantCulture)
                Case Else
                    If TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMdd")
                    If TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                    Return value.ToString()
            End Select
        End Function

        Friend Shared Function AsText(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyyMMdd")
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function
    End Class

    Public Class DataColumns
        Private ReadOnly table As DataTable

        Friend Sub New(table As DataTable)
            Me.table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return table.Cols.Count
            End Get
        End Property

        ''' <summary>Adds a column (existing rows get its empty value); a second column of the same name is refused.</summary>
        Public Function Add(uid As String, type As BoFieldsType, Optional size As Integer = 254) As DataColumn
            Using UiGate.Hold()
                Return AddLocked(uid, type, size)
            End Using
        End Function

        Private Function AddLocked(uid As String, type As BoFieldsType, size As Integer) As DataColumn
            If table.Cols.Any(Function(c) c.Name = uid) Then Throw New ArgumentException("DataTable " & table.UniqueID & ": column " & uid & " already exists")
            Dim col As New DataColumn(uid, type, size)
            table.Cols.Add(col)
            For i = 0 To table.Data.Count - 1
                Dim r = table.Data(i)
                ReDim Preserve r(table.Cols.Count - 1)
                r(table.Cols.Count - 1) = DataTable.DefaultValue(type)
                table.Data(i) = r
            Next
            Return col
        End Function

        Public Function Item(index As Object) As DataColumn
            Return table.Cols(table.ColumnIndex(index))
        End Function
    End Class

    Public Class DataColumn
        Friend Sub New(name As String, type As BoFieldsType, size As Integer)
            Me.Name = name
            Me.Type = type
            MaxLength = size
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As BoFieldsType
        Public ReadOnly Property MaxLength As Integer
    End Class

    Public Class DataRows
        Private ReadOnly table As DataTable

        Friend Sub New(table As DataTable)
            Me.table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return table.Data.Count
            End Get
        End Property

        ''' <summary>Appends rows of empty values.</summary>
        Public Sub Add(Optional count As Integer = 1)
            Using UiGate.Hold()
                For n = 1 To count
                    table.Data.Add(table.Cols.Select(Function(c) DataTable.DefaultValue(c.Type)).ToArray())
                Next
            End Using
        End Sub

        Public Sub Remove(rowIndex As Integer)
            Using UiGate.Hold()
                table.Data.RemoveAt(rowIndex)
            End Using
        End Sub

        Public Sub Clear()
            Using UiGate.Hold()
                table.Data.Clear()
            End Using
        End Sub
    End Class

    Public Class DBDataSources
        Inherits KeyedList(Of DBDataSource)

        Public Function Add(tableName As String) As DBDataSource
            Return AddUnique(tableName, "DBDataSources.Add: " & tableName & " already exists", Function() New DBDataSource(tableName))
        End Function

        Protected Overrides Function KeyOf(x As DBDataSource) As String
            Return x.TableName
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "DBDataSources.Item: no DB data source " & key
        End Function
    End Class

    ''' <summary>Records of one company table (values as text: numbers invariant, dates yyyyMMdd); Query reads
    ''' them from the database, the form's save writes them back.</summary>
    Public Class DBDataSource
        Private rows As System.Data.DataTable

        Friend Sub New(tableName As String)
            Me.TableName = tableName
        End Sub

        Public ReadOnly Property TableName As String
        ''' <summary>The current record (the one bound items show).</summary>
        Public Property Offset As Integer

        ''' <summary>The records held (columns are the table's, read from the database on first use).</summary>
        Friend ReadOnly Property Table As System.Data.DataTable
            Get
                Using UiGate.Hold()
                    If rows Is Nothing Then Load("SELECT * FROM """ & TableName & """ LIMIT 0")
                    Return rows
                End Using
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Using UiGate.Hold()
                    Return Table.Rows.Count
                End Using
            End Get
        End Property

        ''' <summary>Reads the table's rows that meet all the conditions (each "field" = value).</summary>
        Public Sub Query(Optional conditions As Conditions = Nothing)
            ' Only each condition's Alias and CondVal are read here: every condition becomes an
            ' equality on the field's text form, and all of them are joined with AND. The UI API's
            ' conditions also carry an operation, a relationship and brackets, so ranges, "not
            ' equal" tests and OR groups set by a caller would be matched here as plain
            ' equalities.
            Dim sql = "SELECT * FROM """ & TableName & """"
            Dim args As New List(Of Object)
            If conditions IsNot Nothing AndAlso conditions.Count > 0 Then
                Dim parts As New List(Of String)
                For i = 0 To conditions.Count - 1
                    Dim c = conditions.Item(i)
                    parts.Add("CAST(""" & c.Alias & """ AS TEXT) = @p" & args.Count)
                    args.Add(c.CondVal)
                Next
                sql &= " WHERE " & String.Join(" AND ", parts)
            End If
            sql &= KeyOrder()
            Load(sql, args.ToArray())
            Offset = 0
        End Sub

        ''' <summary>Records in the order of the table's line or key column.</summary>
        Private Function KeyOrder() As String
            Dim cols = SAPbobsCOM.StandInDb.TableColumns(TableName)
            For Each k In {"LineId", "LineNum", "VisOrder", "DocEntry", "Code"}
                If cols.ContainsKey(k) Then Return " ORDER BY """ & k & """"
            Next
            Return ""
        End Function

        Private Sub Load(sql As String, ParamArray args() As Object)
            Dim t = SAPbobsCOM.StandInDb.Query(sql, args)
            Using UiGate.Hold()
                rows = New System.Data.DataTable(TableName)
                For Each c As System.Data.DataColumn In t.Columns
                    rows.Columns.Add(c.ColumnName, GetType(String))
                Next
                For Each r As System.Data.DataRow In t.Rows
                    rows.Rows.Add(r.ItemArray.Select(Function(v) If(TypeOf v Is DBNull, "", DataTable.AsText(v))).ToArray())
                Next
            End Using
        End Sub

        Public Function GetValue(field As Object, record As Integer) As String
            Using UiGate.Hold()
                Return CStr(Table.Rows(record)(FieldIndex(field)))
            End Using
        End Function

        Public Sub SetValue(field As Object, record As Integer, value As Object)
            Using UiGate.Hold()
                Table.Rows(record)(FieldIndex(field)) = DataTable.AsText(value)
            End Using
        End Sub

        ''' <summary>Inserts an empty record at the position (Size or more appends).</summary>
        Public Sub InsertRecord(record As Integer)
            Using UiGate.Hold()
                Dim r = Table.NewRow()
                For Each c As System.Data.DataColumn In Table.Columns
                    r(c) = ""
                Next
                Table.Rows.InsertAt(r, Math.Min(record, Table.Rows.Count))
            End Using
        End Sub

        Public Sub RemoveRecord(record As Integer)
            Using UiGate.Hold()
                Table.Rows.RemoveAt(record)
            End Using
        End Sub

        Public Sub Clear()
            Using UiGate.Hold()
                Table.Rows.Clear()
            End Using
        End Sub

        Private Function FieldIndex(field As Object) As Integer
            If TypeOf field Is String Then
                Dim i = Table.Columns.IndexOf(CStr(field))
                If i < 0 Then Throw New ArgumentException("DBDataSource " & TableName & ": no field " & CStr(field))
                Return i
            End If
            Return CInt(field)
        End Function
    End Class

    Public Class UserDataSources
        Inherits KeyedList(Of UserDataSource)

        Public Function Add(uid As String, dataType As BoDataType, Optional length As Integer = 0) As UserDataSource
            Return AddUnique(uid, "UserDataSources.Add: " & uid & " already exists", Function() New UserDataSource(uid, dataType, length))
        End Function

        Protected Overrides Function KeyOf(x As UserDataSource) As String
            Return x.UID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "UserDataSources.Item: no user data source " & key
        End Function
    End Class

    Public Class UserDataSource
        Friend Sub New(uid As String, dataType As BoDataType, length As Integer)
            Me.UID = uid
            Me.DataType = dataType
            Me.Length = length
        End Sub

        Public ReadOnly Property UID As String
        Public ReadOnly Property DataType As BoDataType
        Public ReadOnly Property Length As Integer
        Public Property Value As String = ""
    End Class

End Namespace
