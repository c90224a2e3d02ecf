' Stand-in for the ERP's DI API: SBObob (the bridge's formatting helpers), using the company settings in OADM.
Imports System.Data
Imports System.Globalization

Namespace SAPbobsCOM

    Public Class SBObob
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ' The amount rounded to the company's decimals for the precision ("PriceDec", "MeasureDec", "RateDec"),
        ' written with the company's separators; the text is field 0 of the returned recordset.
        Public Function Format_MoneyToString(value As Double, precision As BoMoneyPrecisionTypes) As Recordset
            Dim decCol = "PriceDec"
            If precision = BoMoneyPrecisionTypes.mpMeasure Then decCol = "MeasureDec"
            If precision = BoMoneyPrecisionTypes.mpRate Then decCol = "RateDec"
            Dim adm = StandInDb.Query("SELECT """ & decCol & """, ""DecSep"", ""ThousSep"" FROM ""OADM"" LIMIT 1")
            If adm.Rows.Count = 0 Then Throw _company.FailEx(-1102, "OADM holds no company row")
            Dim decimals = CInt(adm.Rows(0)(0))
            Dim nfi = CType(CultureInfo.InvariantCulture.NumberFormat.Clone(), NumberFormatInfo)
            nfi.NumberDecimalSeparator = CStr(adm.Rows(0)(1))
            nfi.NumberGroupSeparator = CStr(adm.Rows(0)(2))
            Dim text = Math.Round(value, decimals, MidpointRounding.AwayFromZero).ToString("N" & decimals, nfi)
            Return OneValue(GetType(String), text)
        End Function

        ' The date written in the text (yyyyMMdd, yyyy-MM-dd or an invariant-culture date); field 0 of the
        ' returned recordset. Text that is no date fails.
        Public Function Format_StringToDate(text As String) As Recordset
            Dim d As DateTime
            If Not DateTime.TryParseExact(text, {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso
               Not DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Throw _company.FailEx(-1201, "'" & text & "' is not a date")
            End If
            Return OneValue(GetType(DateTime), d.Date)
        End Function

        Private Function OneValue(t As Type, v As Object) As Recordset
            Dim dt As New DataTable()
            dt.Columns.Add("Value", t)
            dt.Rows.Add(v)
            Return New Recordset(_company, dt)
        End Function

    End Class

End Namespace
