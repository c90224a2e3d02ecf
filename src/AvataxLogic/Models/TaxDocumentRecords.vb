' The records of one table of a sales document read from the database (its header, lines, freight
' rows or addresses), read as the tax calculation reads a form's DB data source: GetValue(field, record) as text, Size.
Imports System.Globalization

Namespace Global.Valrabex.AvataxLogic.Models

    Public Class TaxDocumentRecords
        Private ReadOnly _rs As SAPbobsCOM.Recordset

        Public Sub New(rs As SAPbobsCOM.Recordset)
            _rs = rs
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return _rs.RecordCount
            End Get
        End Property

        ''' <summary>The field of the record (from 0) as a form shows it: dates yyyyMMdd (none: ""), numbers with a point.</summary>
        Public Function GetValue(field As String, record As Integer) As String
            _rs.MoveFirst()
            For i = 1 To record
                _rs.MoveNext()
            Next
            Dim v = _rs.Fields.Item(field).Value
            If TypeOf v Is Date Then Return If(CDate(v).Year < 1900, "", CDate(v).ToString("yyyyMMdd"))
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return CStr(v)
        End Function
    End Class

End Namespace
