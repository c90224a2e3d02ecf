' Client stand-in (UI API): grids (showing a form data table) and matrices (rows of cells, loaded from and
' flushed to DB data sources), held in memory.
Namespace SAPbouiCOM

    Public Class Grid
        Inherits ItemSpecific

        Private table As DataTable
        Private sortColumn As String

        Friend Sub New(item As Item)
            MyBase.New(item)
            Columns = New GridColumns(Me)
            Rows = New GridRows(Me)
        End Sub

        Public ReadOnly Property Columns As GridColumns
        Public ReadOnly Property Rows As GridRows
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto

        ''' <summary>The data table the grid shows; setting another one resets the columns and selection.</summary>
        Public Property DataTable As DataTable
            Get
                Return table
            End Get
            Set(value As DataTable)
                Using UiGate.Hold()
                    table = value
                    sortColumn = Nothing
                    Columns.Reset()
                    Rows.SelectedRows.Clear()
                End Using
            End Set
        End Property

        ''' <summary>The data table row shown on the grid row: the same unless the user sorted the grid (the stand-in
        ''' does not group).</summary>
        Public Function GetDataTableRowIndex(rowIndex As Object) As Integer
            Using UiGate.Hold()
                If sortColumn Is Nothing OrElse Not table.Cols.Any(Function(x) x.Name = sortColumn) Then Return CInt(rowIndex)
                Dim c = table.ColumnIndex(sortColumn)
                Return Enumerable.Range(0, table.Data.Count).OrderBy(Function(r) table.Data(r)(c), Comparer(Of Object).Default).ElementAt(CInt(rowIndex))
            End Using
        End Function

        ''' <summary>The user sorts the grid by a sortable column (ascending); the data table keeps its order.</summary>
        Friend Sub Sort(column As String)
            Using UiGate.Hold()
                If Not Columns.Item(column).TitleObject.Sortable Then Throw New InvalidOperationException("column " & column & " is not sortable")
                sortColumn = table.Columns.Item(column).Name
            End Using
        End Sub
    End Class

    Public Class GridColumns
        Private ReadOnly grid As Grid
        Private ReadOnly cache As New Dictionary(Of String, GridColumn)

        Friend Sub New(grid As Grid)
            Me.grid = grid
        End Sub

        Friend Sub Reset()
            cache.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return If(grid.DataTable Is Nothing, 0, grid.DataTable.Columns.Count)
            End Get
        End Property

        ''' <summary>The grid column of a data table column (by name or index), or the row headers ("RowsHeader",
        ''' not counted in Count).</summary>
        Public Function Item(index As Object) As GridColumn
            Using UiGate.Hold()
                If grid.DataTable Is Nothing Then Throw New InvalidOperationException("Grid " & grid.Item.UniqueID & ": no data table")
                Dim name = If(TypeOf index Is String AndAlso CStr(index) = "RowsHeader", "RowsHeader", grid.DataTable.Columns.Item(index).Name)
                Dim c As GridColumn = Nothing
                If Not cache.TryGetValue(name, c) Then
                    ' Every grid column is made as an EditTextColumn, whatever its data table
                    ' column holds, and setting Type later keeps the same object. In SAP's UI API
                    ' the column object follows the column type, so a column set to gct_ComboBox
                    ' or gct_CheckBox casts to ComboBoxColumn or CheckBoxColumn.
                    c = New EditTextColumn(name)
                    cache(name) = c
                End If
                Return c
            End Using
        End Function
    End Class

    Public Class GridColumn
        Friend Sub New(uid As String)
            UniqueID = uid
            TitleObject = New ColumnTitle With {.Caption = uid}
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TitleObject As ColumnTitle
        Public Property Type As BoGridColumnType = BoGridColumnType.gct_EditText
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer
        Public Property RightJustified As Boolean
        Public Property Description As String = ""
    End Class

    Public Class EditTextColumn
        Inherits GridColumn

        Friend Sub New(uid As String)
            MyBase.New(uid)
        End Sub

        ''' <summary>The business object the column's link arrow opens (e.g. "2").</summary>
        Public Property LinkedObjectType As String = ""
    End Class

    Public Class ColumnTitle
        Public Property Caption As String = ""
        Public Property Sortable As Boolean
    End Class

    Public Class GridRows
        Private ReadOnly grid As Grid

        Friend Sub New(grid As Grid)
            Me.grid = grid
            SelectedRows = New SelectedRows()
        End Sub

        Public ReadOnly Property SelectedRows As SelectedRows

        Public ReadOnly Property Count As Integer
            Get
                Return If(grid.DataTable Is Nothing, 0, grid.DataTable.Rows.Count)
            End Get
        End Property
    End Class

    Public Class SelectedRows
        Private ReadOnly list As New List(Of Integer)

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>The grid row of the index-th selected row (in row order).</summary>
        Public Function Item(index As Object, Optional orderType As BoOrderType = BoOrderType.ot_RowOrder) As Integer
            Using UiGate.Hold()
                ' orderType is ignored, so selected rows always come back in ascending grid row
                ' order. In SAP's UI API, ot_SelectionOrder returns them in the order the user
                ' selected them.
                Return list.OrderBy(Function(r) r).ElementAt(CInt(index))
            End Using
        End Function

        Public Sub Add(rowIndex As Integer)
            Using UiGate.Hold()
                If Not list.Contains(rowIndex) Then list.Add(rowIndex)
            End Using
        End Sub

        Public Sub Remove(rowIndex As Integer)
            Using UiGate.Hold()
                list.Remove(rowIndex)
            End Using
        End Sub

        Public Sub Clear()
            Using UiGate.Hold()
                list.Clear()
            End Using
        End Sub

        Friend Function Contains(rowIndex As Integer) As Boolean
            Using UiGate.Hold()
                Return list.Contains(rowIndex)
            End Using
        End Function
    End Class

    ''' <summary>A matrix: rows of cells (1-based) per column; bound columns load from / flush to their DB data source.</summary>
    Public Class Matrix
        Inherits ItemSpecific

        Friend ReadOnly RowValues As New List(Of Dictionary(Of String, String))

        Friend Sub New(item As Item)
            MyBase.New(item)
            Columns = New MatrixColumns(Me)
        End Sub

        Public ReadOnly Property Columns As MatrixColumns
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto

        Public ReadOnly Property RowCount As Integer
            Get
                Return RowValues.Count
            End Get
        End Property

        ''' <summary>The rows shown (the stand-in hides no rows).</summary>
        Public ReadOnly Property VisualRowCount As Integer
            Get
                Return RowValues.Count
            End Get
        End Property

        ''' <summary>
        ''' New rows are always appended after the last row. SAP's AddRow also takes a position to
        ''' insert the rows at, and this stub has no such argument.
        ''' </summary>
        Public Sub AddRow(Optional count As Integer = 1)
            Using UiGate.Hold()
                For n = 1 To count
                    RowValues.Add(New Dictionary(Of String, String))
                Next
            End Using
        End Sub

        Public Sub Clear()
            Using UiGate.Hold()
                RowValues.Clear()
            End Using
        End Sub

        ''' <summary>One row per record of the DB data source of the bound columns, with the bound fields' values.</summary>
        Public Sub LoadFromDataSource()
            Using UiGate.Hold()
                LoadLocked()
            End Using
        End Sub

        Private Sub LoadLocked()
            Dim bound = Columns.All.Where(Function(c) c.DataBind.DataBound AndAlso c.DataBind.TableName <> "").ToList()
            RowValues.Clear()
            If bound.Count = 0 Then Return
            Dim ds = Item.Form.DataSources.DBDataSources.Item(bound(0).DataBind.TableName)
            For r = 0 To ds.Size - 1
                Dim row As New Dictionary(Of String, String)
                For Each c In bound
                    row(c.UniqueID) = Item.Form.DataSources.DBDataSources.Item(c.DataBind.TableName).GetValue(c.DataBind.Alias, r)
                Next
                RowValues.Add(row)
            Next
        End Sub

        ''' <summary>Writes the bound cells back to the DB data source's records (records added as needed).</summary>
        Public Sub FlushToDataSource()
            Using UiGate.Hold()
                FlushLocked()
            End Using
        End Sub

        Private Sub FlushLocked()
            For Each c In Columns.All.Where(Function(x) x.DataBind.DataBound AndAlso x.DataBind.TableName <> "")
                Dim ds = Item.Form.DataSources.DBDataSources.Item(c.DataBind.TableName)
                While ds.Size > RowValues.Count
                    ds.RemoveRecord(ds.Size - 1)
                End While
                For r = 0 To RowValues.Count - 1
                    If r >= ds.Size Then ds.InsertRecord(ds.Size)
                    Dim v As String = Nothing
                    RowValues(r).TryGetValue(c.UniqueID, v)
                    ds.SetValue(c.DataBind.Alias, r, If(v, ""))
                Next
            Next
        End Sub
    End Class

    Public Class MatrixColumns
        Inherits KeyedList(Of Column)
        Private ReadOnly matrix As Matrix

        Friend Sub New(matrix As Matrix)
            Me.matrix = matrix
        End Sub

        Public Function Add(uid As String, type As BoFormItemTypes) As Column
            Return AddUnique(uid, "Matrix " & matrix.Item.UniqueID & ": column " & uid & " already exists", Function() New Column(matrix, uid, type))
        End Function

        Protected Overrides Function KeyOf(x As Column) As String
            Return x.UniqueID
        End Function

        Protected Overrides Function NotFound(key As String) As String
            Return "Matrix " & matrix.Item.UniqueID & ": no column " & key
        End Function
    End Class

    Public Class Column
        Friend ReadOnly Matrix As Matrix

        Friend Sub New(matrix As Matrix, uid As String, type As BoFormItemTypes)
            Me.Matrix = matrix
            UniqueID = uid
            Me.Type = type
            Cells = New Cells(Me)
            DataBind = New DataBind(Nothing)
            TitleObject = New ColumnTitle With {.Caption = uid}
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public ReadOnly Property Cells As Cells
        ''' <summary>The column's binding (used by LoadFromDataSource / FlushToDataSource).</summary>
        Public ReadOnly Property DataBind As DataBind
        Public ReadOnly Property TitleObject As ColumnTitle
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer
        Public Property Description As String = ""
        ''' <summary>From the XML: check-box columns' values, the choose-from-list and link arrow's object, a
        ''' combo column's values.</summary>
        Friend Property ValOn As String = "Y"
        Friend Property ValOff As String = "N"
        Friend Property ChooseFromListUID As String = ""
        Friend Property LinkedObjectType As String = ""
        Friend ReadOnly Property ValidValues As New ValidValues()
    End Class

    Public Class Cells
        Private ReadOnly column As Column

        Friend Sub New(column As Column)
            Me.column = column
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return column.Matrix.RowValues.Count
            End Get
        End Property

        ''' <summary>The cell of the row (1-based); throws for a row the matrix does not have.</summary>
        Public Function Item(row As Object) As Cell
            Using UiGate.Hold()
                Dim r = CInt(row)
                If r < 1 OrElse r > column.Matrix.RowValues.Count Then Throw New ArgumentOutOfRangeException("row", "Matrix " & column.Matrix.Item.UniqueID & ": no row " & r)
                Return New Cell(column, r)
            End Using
        End Function
    End Class

    Public Class Cell
        Private ReadOnly _column As Column

        Friend Sub New(column As Column, row As Integer)
            _column = column
            Me.Row = row
        End Sub

        Public ReadOnly Property Row As Integer

        ''' <summary>The cell's object by the column type (a check box, a combo box with the column's values, else
        ''' an edit text); its value reads and writes the cell.</summary>
        Public ReadOnly Property Specific As Object
            Get
                Dim item = _column.Matrix.Item
                Select Case _column.Type
                    Case BoFormItemTypes.it_CHECK_BOX
                        Return New CheckBox(item) With {.CellOf = Me, .ValOn = _column.ValOn, .ValOff = _column.ValOff}
                    Case BoFormItemTypes.it_COMBO_BOX
                        Dim c As New ComboBox(item) With {.CellOf = Me}
                        For Each v In _column.ValidValues.All
                            c.ValidValues.Add(v.Value, v.Description)
                        Next
                        Return c
                    Case Else
                        Return New EditText(item) With {.CellOf = Me}
                End Select
            End Get
        End Property

        Friend ReadOnly Property Column As Column
            Get
                Return _column
            End Get
        End Property

        Friend Property Value As String
            Get
                Using UiGate.Hold()
                    Dim v As String = Nothing
                    _column.Matrix.RowValues(Row - 1).TryGetValue(_column.UniqueID, v)
                    Return If(v, "")
                End Using
            End Get
            Set(v As String)
                Using UiGate.Hold()
                    _column.Matrix.RowValues(Row - 1)(_column.UniqueID) = v
                End Using
            End Set
        End Property
    End Class

End Namespace
