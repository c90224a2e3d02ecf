' Tax calculation on an open sales-document form: reads the document from the form, has the tax service calculate it,
' and sets the result where the tax mode puts it (freight rows, a tax line, the lines' tax codes), or previews it.
Imports System.Globalization
Imports Avalara.AvaTax.RestClient
Imports Valrabex.AvataxLogic.Models
Imports Valrabex.Common
Imports ModeType = Valrabex.AvataxLogic.AvataxSettings.AvataxModeType

Namespace Global.Valrabex.AvataxLogic

    Public Class VisualBiz

        ''' <summary>
        ''' Before an add (isFormDataEvent False): calculates the document on the form and puts the tax where the tax mode
        ''' says, sets the document's tax fields and writes a log record. After an add (True): records the saved document
        ''' with the service, committed or not per the settings; a draft is not recorded. previewOnly: shows the tax and
        ''' changes nothing. returnObject: the service's TransactionModel. Errors come back as a failed result.
        ''' </summary>
        Public Shared Function VisualFormTaxCalculateAndSet(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean, draftBeingCreated As Boolean, previewOnly As Boolean) As FunctionResult
            If draftBeingCreated Then
                Dim skipped As New FunctionResult
                skipped.SetSucceed()
                Return skipped
            End If
            Return FormTaxCalculate(form, isFormDataEvent, isCancelInvoice, previewOnly, True)
        End Function

        ''' <summary>Shows the document's tax as the service calculates it, without changing the document.</summary>
        Public Shared Sub PreviewFormTaxCalculate(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean)
            VisualFormTaxCalculateAndSet(form, isFormDataEvent, isCancelInvoice, False, True)
        End Sub

        ''' <summary>The calculation; placeTax False sets only the document's tax fields (event-specific mode).</summary>
        Friend Shared Function FormTaxCalculate(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean, previewOnly As Boolean, placeTax As Boolean) As FunctionResult
            Dim result As New FunctionResult
            Dim doc As TaxDocumentModel = Nothing
            Dim request As CreateTransactionModel = Nothing
            Dim t As TransactionModel = Nothing
            Dim method = If(previewOnly, "Preview", If(isFormDataEvent, "Record", If(placeTax, "Calculate", "Document")))
            Try
                doc = DocumentRead(form, isCancelInvoice)
                If doc.Lines.Count = 0 Then
                    ' Nothing to calculate (no lines, or only the tax line): the document goes on as it is.
                    Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("AvaTax: the document has no lines to calculate", "warning", "VisualBiz")
                    result.SetSucceed()
                    Return result
                End If
                Dim client = AvataxCommon.AvataxClientGet()
                If Not client.succeed Then Throw New InvalidOperationException(client.error)
                request = TaxBiz.TransactionRequestBuild(doc, TaxBiz.TransactionTypeGet(doc, isFormDataEvent), isFormDataEvent AndAlso AvataxSettings.PostAsCommittedOrUncommitted = "C")
                result = TaxBiz.TransactionCreate(request, DirectCast(client.returnObject, AvaTaxClient))
                If result.succeed Then
                    t = DirectCast(result.returnObject, TransactionModel)
                    If previewOnly Then
                        Preview(doc, t)
                    ElseIf Not isFormDataEvent Then
                        ResultSet(form, doc, t, placeTax)
                    End If
                End If
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "VisualBiz." & method, False)
                result.SetFailed(ex)
            End Try
            TaxBiz.CalculationLog(doc, request, t, result.error, method)
            If Not result.succeed Then
                Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("AvaTax: " & result.error, "error", "VisualBiz")
            ElseIf Not previewOnly Then
                Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("AvaTax: tax " & Money(doc.Sign * t.totalTax) &
                    If(isFormDataEvent, " recorded as " & request.code & " (" & t.status.ToString() & ")", " calculated"), "success", "VisualBiz")
            End If
            Return result
        End Function

        ''' <summary>
        ''' The document on the form: header, customer (code per the settings' field, entity use code and exemption number of
        ''' its ship-to address, or the document's own), ship-to address, the item or service lines (skipping the tax line),
        ''' and the freight rows when the settings send them as lines (skipping the tax freight rows).
        ''' </summary>
        Friend Shared Function DocumentRead(form As SAPbouiCOM.Form, isCancel As Boolean) As TaxDocumentModel
            Dim head = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "master")
            Dim lines = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "item")
            Dim freight = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "freight")
            Dim address = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "address")
            If head Is Nothing OrElse lines Is Nothing Then Throw New InvalidOperationException("Form " & form.TypeEx & " holds no sales document")
            Return DocumentBuild(form.TypeEx, isCancel, head, lines, freight, address, False)
        End Function

        ''' <summary>
        ''' The document from its records (header, lines, freight rows, ship-to address), each offering GetValue(field, record)
        ''' as text and Size: a form's DB data sources, or TaxDocumentRecords read from the database (TaxBiz's reconcile,
        ''' which sets useCache: warehouses and freights then come from Cache).
        ''' </summary>
        Friend Shared Function DocumentBuild(formType As String, isCancel As Boolean, head As Object, lines As Object, freight As Object, address As Object, useCache As Boolean) As TaxDocumentModel
            Dim doc As New TaxDocumentModel With {
                .FormType = formType, .IsCancel = isCancel, .IsReturn = {"179", "180", "234234567"}.Contains(formType),
                .DocEntry = CInt(Num(head.GetValue("DocEntry", 0))), .DocNum = head.GetValue("DocNum", 0).Trim, .CardCode = head.GetValue("CardCode", 0).Trim,
                .ShipToCode = head.GetValue("ShipToCode", 0).Trim, .Currency = head.GetValue("DocCur", 0).Trim, .DocDate = Date.Today}
            Dim docDate = head.GetValue("DocDate", 0).Trim
            If docDate <> "" Then doc.DocDate = Date.ParseExact(docDate, "yyyyMMdd", CultureInfo.InvariantCulture)
            If doc.CardCode = "" Then Throw New InvalidOperationException("The document has no customer")
            If address IsNot Nothing AndAlso address.Size > 0 Then
                doc.ShipTo = New AvataxAddressRequestModel With {
                    .Line1 = address.GetValue("StreetS", 0).Trim, .City = address.GetValue("CityS", 0).Trim, .Region = address.GetValue("StateS", 0).Trim,
                    .PostalCode = address.GetValue("ZipCodeS", 0).Trim, .Country = address.GetValue("CountryS", 0).Trim}
            End If

            Dim rs = Globals.RunQuery("TaxBizCustomerGet", doc.CardCode, If(AvataxSettings.CustomerCodeField = "", "CardCode", AvataxSettings.CustomerCodeField), doc.ShipToCode)
            If rs.RecordCount > 0 Then
                doc.CustomerCode = Text(rs, "CustCode")
                doc.EntityUseCode = Text(rs, "EntityCode")
                doc.ExemptionNo = Text(rs, "ExemptNo")
            End If
            Globals.ReleaseObject(rs)
            If doc.CustomerCode = "" Then doc.CustomerCode = doc.CardCode
            If head.GetValue("U_VALRABEX_TAXEXNUM", 0).Trim <> "" Then doc.ExemptionNo = head.GetValue("U_VALRABEX_TAXEXNUM", 0).Trim
            If head.GetValue("U_VALRABEX_CUUT", 0).Trim <> "" Then doc.EntityUseCode = head.GetValue("U_VALRABEX_CUUT", 0).Trim

            Dim service = head.GetValue("DocType", 0).Trim = "S"
            Dim priceList = ""
            Dim byPriceList = Global.Avatax.AvataxCommonBiz.GetItemPriceMode(priceList) = Global.Avatax.AvataxCommonBiz.ItemPriceMode.PriceList
            For i = 0 To lines.Size - 1
                Dim code = lines.GetValue(If(service, "Dscription", "ItemCode"), i).Trim
                If code = "" OrElse code = AvataxSettings.LineItemCode Then Continue For
                Dim l As New TaxDocumentLineModel With {
                    .Number = CStr(doc.Lines.Count + 1), .Index = i, .Description = lines.GetValue("Dscription", i).Trim,
                    .Quantity = If(service, 1D, Num(lines.GetValue("Quantity", i))), .Amount = Num(lines.GetValue("LineTotal", i)),
                    .TaxCode = lines.GetValue("U_VALRABEX_TAXCODE", i).Trim}
                If Not service Then
                    l.ItemCode = code
                    rs = Globals.RunQuery("TaxBizItemGet", code, If(AvataxSettings.ItemCodeField = "", "ItemCode", AvataxSettings.ItemCodeField))
                    If rs.RecordCount > 0 Then
                        If l.TaxCode = "" Then l.TaxCode = Text(rs, "TaxCode")
                        l.ServiceItemCode = Text(rs, "Code")
                    End If
                    Globals.ReleaseObject(rs)
                    If l.ServiceItemCode = "" Then l.ServiceItemCode = code
                    If byPriceList Then
                        rs = Globals.RunQuery("TaxBizItemPriceGet", code, CInt(priceList))
                        If rs.RecordCount > 0 Then l.Amount = Num(rs.Fields.Item("Price").Value) * l.Quantity
                        Globals.ReleaseObject(rs)
                    End If
                End If
                doc.Lines.Add(l)
            Next

            If AvataxSettings.SendFreightAsItemLines AndAlso freight IsNot Nothing Then
                Dim taxFreights = TaxFreightCodes()
                For i = 0 To freight.Size - 1
                    Dim code = freight.GetValue("ExpnsCode", i).Trim
                    Dim amount = Num(freight.GetValue("LineTotal", i))
                    If code = "" OrElse amount = 0 OrElse taxFreights.Contains(code) Then Continue For
                    Dim l As New TaxDocumentLineModel With {
                        .Number = "F" & (doc.Lines.Where(Function(x) x.IsFreight).Count() + 1), .IsFreight = True, .Index = i, .ItemCode = code,
                        .ServiceItemCode = "FREIGHT", .Quantity = 1, .Amount = amount, .TaxCode = freight.GetValue("U_VALRABEX_TAXCODE", i).Trim}
                    If useCache AndAlso Cache.CachedFreights.ContainsKey(code) Then
                        If l.TaxCode = "" Then l.TaxCode = Cache.CachedFreights(code).Value
                        l.Description = Cache.CachedFreights(code).Key
                    Else
                        rs = Globals.RunQuery("TaxBizFreightTaxCodeGet", CInt(Num(code)))
                        If rs.RecordCount > 0 Then
                            If l.TaxCode = "" Then l.TaxCode = Text(rs, "TaxCode")
                            l.Description = Text(rs, "ExpnsName")
                        End If
                        Globals.ReleaseObject(rs)
                    End If
                    doc.Lines.Add(l)
                Next
            End If

            ' Ship-from: the warehouse of the first line, when it has an address.
            Dim first = doc.Lines.FirstOrDefault(Function(x) Not x.IsFreight)
            Dim whs = If(first Is Nothing OrElse service, "", lines.GetValue("WhsCode", first.Index).Trim)
            If useCache AndAlso Cache.CachedWarehouses.ContainsKey(whs) Then
                doc.ShipFrom = Cache.CachedWarehouses(whs)
            ElseIf whs <> "" Then
                rs = Globals.RunQuery("TaxBizWarehouseAddressGet", whs)
                If rs.RecordCount > 0 AndAlso Text(rs, "ZipCode") <> "" Then
                    doc.ShipFrom = New AvataxAddressRequestModel With {
                        .Line1 = Text(rs, "Street"), .City = Text(rs, "City"), .Region = Text(rs, "State"), .PostalCode = Text(rs, "ZipCode"), .Country = Text(rs, "Country")}
                End If
                Globals.ReleaseObject(rs)
                If useCache Then Cache.CachedWarehouses(whs) = doc.ShipFrom
            End If
            Return doc
        End Function

        ''' <summary>
        ''' Puts the result on the form: per the tax mode the tax freight row(s) (through the freight form), the tax line, or
        ''' the lines' external tax code with their tax and jurisdiction amounts; always the lines' and the freight rows' tax
        ''' fields and the document's (total tax, calculated, calculation date).
        ''' </summary>
        Private Shared Sub ResultSet(form As SAPbouiCOM.Form, doc As TaxDocumentModel, t As TransactionModel, placeTax As Boolean)
            Dim mode = If(placeTax, AvataxSettings.AvataxMode, ModeType.EventSpecific)
            Dim s = CDec(doc.Sign)
            Dim head = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "master")
            Dim lines = Global.Avatax.AvataxCommonBiz.GetDataSource(form, "item")
            Dim service = head.GetValue("DocType", 0).Trim = "S"
            Dim matrix As SAPbouiCOM.Matrix = form.Items.Item(If(service, "39", "38")).Specific
            Dim result = Function(l As TaxDocumentLineModel) t.lines.First(Function(x) x.lineNumber = l.Number)

            ' What the mode needs from the settings, checked before anything is changed.
            Dim freightTax As New Dictionary(Of String, Decimal)
            If mode = ModeType.Freight Then freightTax = FreightTaxAmounts(t, s)
            If mode = ModeType.LineItem AndAlso AvataxSettings.LineItemCode = "" Then Throw New InvalidOperationException("No tax line item in the settings")
            Dim external = mode = ModeType.Tax3rdParty
            Dim jurisdictions As SAPbouiCOM.DBDataSource = Nothing
            If external Then
                If AvataxSettings.ExternalTaxCode = "" Then Throw New InvalidOperationException("No external tax code in the settings")
                For Each type In t.summary.Select(Function(x) x.jurisType).Distinct()
                    If Not AvataxSettings.ExternalTaxAuthorities.ContainsKey(type) OrElse AvataxSettings.ExternalTaxAuthorities(type).Key = "" Then
                        Throw New InvalidOperationException("No external tax authority for the " & type.ToString() & " jurisdiction in the settings")
                    End If
                Next
                jurisdictions = form.DataSources.DBDataSources.Item(lines.TableName.Substring(0, lines.TableName.Length - 1) & "4")
                jurisdictions.Clear()
            End If

            For Each l In doc.Lines.Where(Function(x) Not x.IsFreight)
                Dim r = result(l)
                LineTaxFieldsSet(matrix, l.Index + 1, r, s)
                If external AndAlso r.tax = 0 AndAlso AvataxSettings.ExemptTaxCode <> "" Then
                    ' A line without tax (exempt, not taxable) takes the settings' exempt tax code, with no jurisdictions.
                    Cell(matrix, "160", l.Index + 1, AvataxSettings.ExemptTaxCode)
                    Cell(matrix, "VatSum", l.Index + 1, 0D)
                ElseIf external Then
                    Cell(matrix, "160", l.Index + 1, AvataxSettings.ExternalTaxCode)
                    Cell(matrix, "VatSum", l.Index + 1, s * r.tax)
                    Dim lineNum = lines.GetValue("LineNum", l.Index).Trim
                    For Each d In r.details
                        Dim authority = AvataxSettings.ExternalTaxAuthorities(d.jurisdictionType)
                        jurisdictions.InsertRecord(jurisdictions.Size)
                        Dim k = jurisdictions.Size - 1
                        jurisdictions.SetValue("LineNum", k, If(lineNum = "", CStr(l.Index), lineNum))
                        jurisdictions.SetValue("StaCode", k, authority.Key)
                        jurisdictions.SetValue("StaType", k, authority.Value)
                        jurisdictions.SetValue("TaxRate", k, Amount(d.rate * 100))
                        jurisdictions.SetValue("TaxSum", k, Amount(s * d.tax))
                    Next
                End If
            Next

            If mode = ModeType.Freight OrElse doc.Lines.Any(Function(x) x.IsFreight) Then
                FreightSet(form, doc, t, s, freightTax, external)
            End If
            If mode = ModeType.LineItem Then TaxLineSet(matrix, lines, service, s * t.totalTax)

            head.SetValue("U_VALRABEX_TAXSATAX", 0, Amount(s * t.totalTax))
            head.SetValue("U_VALRABEX_ATCAL", 0, "Y")
            head.SetValue("U_VALRABEX_TAXCDAT", 0, Date.Today.ToString("yyyyMMdd"))
        End Sub

        ''' <summary>Freight mode: the tax per tax freight code: all on the settings' freight, or with discriminated tax per jurisdiction type.</summary>
        Private Shared Function FreightTaxAmounts(t As TransactionModel, s As Decimal) As Dictionary(Of String, Decimal)
            Dim amounts As New Dictionary(Of String, Decimal)
            If Not AvataxSettings.DiscriminateTax Then
                If AvataxSettings.AvataxFreightCode = "" Then Throw New InvalidOperationException("No tax freight in the settings")
                amounts(AvataxSettings.AvataxFreightCode) = s * t.totalTax
                Return amounts
            End If
            For Each g In t.summary.GroupBy(Function(x) x.jurisType)
                Dim code = Global.Avatax.GetData.GetDiscriminateTaxFreightCode(g.Key)
                If String.IsNullOrEmpty(code) Then Throw New InvalidOperationException("No tax freight for the " & g.Key.ToString() & " jurisdiction in the settings")
                amounts(code) = If(amounts.ContainsKey(code), amounts(code), 0D) + s * g.Sum(Function(x) x.tax)
            Next
            Return amounts
        End Function

        ''' <summary>
        ''' Through the freight form (kept hidden): the tax freight rows get their amounts (tax freights of an earlier
        ''' calculation that no longer apply get 0), and the freight rows sent as lines their tax fields.
        ''' </summary>
        Private Shared Sub FreightSet(form As SAPbouiCOM.Form, doc As TaxDocumentModel, t As TransactionModel, s As Decimal, freightTax As Dictionary(Of String, Decimal), external As Boolean)
            Dim taxFreights = TaxFreightCodes()
            Globals.FreightForm = Nothing
            Globals.FreightWindowHide = True
            Try
                form.Items.Item("91").Click()
                Dim f = If(Globals.FreightForm, Globals.SBOApplication.Forms.ActiveForm)
                If f.TypeEx <> "3007" Then Throw New InvalidOperationException("The freight window did not open")
                Dim m As SAPbouiCOM.Matrix = f.Items.Item("3").Specific
                For row = 1 To m.RowCount
                    Dim code = CStr(m.Columns.Item("1").Cells.Item(row).Specific.Value).Trim
                    If freightTax.ContainsKey(code) Then
                        Cell(m, "3", row, freightTax(code))
                    ElseIf taxFreights.Contains(code) Then
                        Cell(m, "3", row, 0D)
                    End If
                    Dim l = doc.Lines.FirstOrDefault(Function(x) x.IsFreight AndAlso x.ItemCode = code)
                    If l Is Nothing Then Continue For
                    Dim r = t.lines.First(Function(x) x.lineNumber = l.Number)
                    LineTaxFieldsSet(m, row, r, s)
                    If external Then
                        Cell(m, "17", row, AvataxSettings.ExternalTaxCode)
                        Cell(m, "18", row, s * r.tax)
                    End If
                Next
                f.Items.Item("1").Click()
            Finally
                Globals.FreightWindowHide = False
            End Try
        End Sub

        ''' <summary>LineItem mode: the tax on a line with the settings' tax item (added when absent and the tax is not zero).</summary>
        Private Shared Sub TaxLineSet(matrix As SAPbouiCOM.Matrix, lines As SAPbouiCOM.DBDataSource, service As Boolean, amount As Decimal)
            Dim row = 0
            For i = 0 To lines.Size - 1
                If lines.GetValue(If(service, "Dscription", "ItemCode"), i).Trim = AvataxSettings.LineItemCode Then row = i + 1
            Next
            If row = 0 Then
                If amount = 0 Then Return
                If matrix.RowCount = 0 OrElse CStr(matrix.Columns.Item("1").Cells.Item(matrix.RowCount).Specific.Value).Trim <> "" Then matrix.AddRow()
                row = matrix.RowCount
                Cell(matrix, "1", row, AvataxSettings.LineItemCode)
            End If
            If Not service Then
                Cell(matrix, "11", row, 1D)
                Cell(matrix, "14", row, amount)
            End If
            Cell(matrix, "21", row, amount)
        End Sub

        ''' <summary>A line's (or freight row's) tax fields: total rate in percent, tax and tax code.</summary>
        Private Shared Sub LineTaxFieldsSet(matrix As SAPbouiCOM.Matrix, row As Integer, r As TransactionLineModel, s As Decimal)
            Cell(matrix, "U_VALRABEX_TAXRATE", row, If(r.taxableAmount = 0, 0D, r.details.Sum(Function(d) d.rate) * 100))
            Cell(matrix, "U_VALRABEX_TAXTAXT", row, s * r.tax)
            Cell(matrix, "U_VALRABEX_TAXCODE", row, If(r.taxCode, ""))
        End Sub

        Private Shared Sub Preview(doc As TaxDocumentModel, t As TransactionModel)
            Dim s = CDec(doc.Sign)
            Dim parts = t.summary.Select(Function(x) x.jurisType.ToString() & " " & x.jurisName & " " & Money(s * x.tax)).ToList()
            Dim message = "AvaTax preview: tax " & Money(s * t.totalTax) & " on taxable " & Money(s * t.totalTaxable) &
                If(parts.Count > 0, " (" & String.Join(", ", parts) & ")", "")
            Global.Avatax.AvataxCommonBiz.SetStatusBarMessage(message, "success", "PreviewFormTaxCalculate")
            Globals.SBOApplication.MessageBox(message)
        End Sub

        ''' <summary>The tax freight codes of the settings: the freight and the per-jurisdiction freights.</summary>
        Private Shared Function TaxFreightCodes() As HashSet(Of String)
            Dim codes As New HashSet(Of String) From {AvataxSettings.AvataxFreightCode}
            For Each type In {JurisdictionType.Country, JurisdictionType.State, JurisdictionType.County, JurisdictionType.City, JurisdictionType.Special}
                codes.Add(If(Global.Avatax.GetData.GetDiscriminateTaxFreightCode(type), ""))
            Next
            codes.Remove("")
            Return codes
        End Function

        Private Shared Sub Cell(matrix As SAPbouiCOM.Matrix, column As String, row As Integer, value As Object)
            matrix.Columns.Item(column).Cells.Item(row).Specific.Value = If(TypeOf value Is Decimal, Amount(CDec(value)), CStr(value))
        End Sub

        Private Shared Function Amount(value As Decimal) As String
            Return value.ToString("0.######", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Money(value As Decimal) As String
            Return value.ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Num(value As Object) As Decimal
            If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value).Trim = "" Then Return 0
            If TypeOf value Is String Then Return Decimal.Parse(CStr(value), NumberStyles.Any, CultureInfo.InvariantCulture)
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Text(rs As SAPbobsCOM.Recordset, field As String) As String
            Return If(rs.Fields.Item(field).Value, "").ToString().Trim()
        End Function

    End Class

End Namespace
