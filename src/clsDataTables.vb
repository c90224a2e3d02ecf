' Helpers that size, number and copy rows between SAP UI DataTables and System.Data DataTables.
' Each method catches and logs its own exceptions through Logger.Ex. A failure part way through
' therefore leaves the target partly filled, and the caller sees no error. When data is copied,
' columns are matched by position; only column definitions are copied by name.
Option Compare Text
Imports SAPbobsCOM
Imports SAPbouiCOM
Public Class clsDataTables

    Public Sub CreateDataTableRows(ByRef pDataTable As SAPbouiCOM.DataTable, ByVal pRowCount As Integer)
        Try
            ' Existing rows are removed first, so the table ends with exactly pRowCount rows. A
            ' count of zero or less leaves it empty.
            pDataTable.Rows.Clear()
            For i As Integer = 0 To pRowCount - 1
                pDataTable.Rows.Add()
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Public Sub SetDataTableRowNumbers(ByVal pDataTable As SAPbouiCOM.DataTable)
        Try
            For i As Integer = 0 To pDataTable.Rows.Count - 1
                ' This needs a column named #. Numbers start at 1, so row 0 gets 1 and row 4 gets
                ' 5.
                pDataTable.SetValue("#", i, i + 1)
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Public Sub VBDataTable_ClearNulls(ByRef pDT As System.Data.DataTable)
        Try
            For i As Integer = 0 To pDT.Rows.Count - 1
                For k As Integer = 0 To pDT.Columns.Count - 1
                    ' Each DBNull becomes an empty string. If a typed column rejects that value,
                    ' the exception ends the sweep and later cells keep their nulls.
                    If IsDBNull(pDT.Rows(i)(k)) = True Then pDT.Rows(i)(k) = ""
                Next
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Public Sub DataSet_CopyDataTableCols(ByRef pDatTab As System.Data.DataTable, ByVal pSAPDataTable As SAPbouiCOM.DataTable)
        Try
            For i As Integer = 0 To pSAPDataTable.Columns.Count - 1
                ' Adding a column by name alone creates a String column. A name that is already
                ' present throws, and the columns after it are not added.
                pDatTab.Columns.Add(pSAPDataTable.Columns.Item(i).Name)
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Public Sub DataSet_CopyData_ToSapDataTable(ByVal pDatTab As System.Data.DataTable, ByRef pSAPDataTable As SAPbouiCOM.DataTable)
        Try
            For i As Integer = 0 To pDatTab.Rows.Count - 1
                pSAPDataTable.Rows.Add()
                For j As Integer = 0 To pSAPDataTable.Columns.Count - 1
                    ' Values are copied by position, so the System.Data table needs at least as
                    ' many columns as the SAP table.
                    pSAPDataTable.SetValue(j, i, pDatTab.Rows(i)(j))
                Next
            Next
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    Public Function SAPDataTable_CopyData_ToDataTable(ByRef pSAPDataTable As SAPbouiCOM.DataTable, Optional ByVal pFilter As Boolean = False, Optional ByVal pColFilter As String = "", Optional ByVal pColValue As String = "") As System.Data.DataTable
        Dim DatTab As New System.Data.DataTable, i, j As Integer
        Dim tmpRow As System.Data.DataRow
        ' This is assigned before the Try so that, on an exception, the caller still gets the
        ' table built so far instead of Nothing.
        SAPDataTable_CopyData_ToDataTable = DatTab
        Try
            For i = 0 To pSAPDataTable.Columns.Count - 1
                DatTab.Columns.Add(pSAPDataTable.Columns.Item(i).Name)
            Next
            For i = 0 To pSAPDataTable.Rows.Count - 1
                If pFilter = False Then
                    tmpRow = DatTab.NewRow
                    For j = 0 To pSAPDataTable.Columns.Count - 1
                        tmpRow(j) = pSAPDataTable.GetValue(j, i)
                    Next
                    DatTab.Rows.Add(tmpRow)
                Else
                    ' Under Option Compare Text this match ignores case; for example a filter
                    ' value of Y also keeps rows holding y. With pFilter False, every row is
                    ' copied.
                    If (pSAPDataTable.GetValue(pColFilter, i) = pColValue) Then
                        tmpRow = DatTab.NewRow
                        For j = 0 To pSAPDataTable.Columns.Count - 1
                            tmpRow(j) = pSAPDataTable.GetValue(j, i)
                        Next
                        DatTab.Rows.Add(tmpRow)
                    End If
                End If
            Next
            SAPDataTable_CopyData_ToDataTable = DatTab
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Function

End Class
