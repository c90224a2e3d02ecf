' Client stand-in (UI API): the client's own behaviour on its sales document forms (133 A/R invoice … 234234567 return
' request, stubs/client-forms.xml): a new document's defaults and number, the customer's ship-to address, line totals,
' the data sources kept in step with the matrices (and an empty last row to type a new line into), the item or service
' matrix by the document type, the totals (lines, freight and tax into DocTotal), the freight form 3007 (arrow "91"),
' the installments form 65021 ("171"), the cancellation (menu 1284) and the save with lines, freight, address, tax
' jurisdictions and installments.
Imports System.Globalization

Namespace SAPbouiCOM

    Friend NotInheritable Class ClientDocuments

        ''' <summary>Form type -> {header table, table stem, object type}.</summary>
        Private Shared ReadOnly Kinds As New Dictionary(Of String, String()) From {
            {"133", {"OINV", "INV", "13"}}, {"60090", {"OINV", "INV", "13"}}, {"60091", {"OINV", "INV", "13"}},
            {"139", {"ORDR", "RDR", "17"}}, {"140", {"ODLN", "DLN", "15"}}, {"149", {"OQUT", "QUT", "23"}},
            {"179", {"ORIN", "RIN", "14"}}, {"180", {"ORDN", "RDN", "16"}}, {"65300", {"ODPI", "DPI", "203"}},
            {"234234567", {"ORRR", "RRR", "234000031"}}}

        ''' <summary>A freight or installments window -> the document form that opened it.</summary>
        Private Shared ReadOnly Parents As New Dictionary(Of Form, Form)
        ''' <summary>A cancellation in the making -> the DocEntry of the document it cancels.</summary>
        Private Shared ReadOnly Cancelled As New Dictionary(Of Form, String)
        Private Shared pendingParent As Form

        ''' <summary>Called by ClientForms.Open right after a client form is built, before its load events.</summary>
        Friend Shared Sub Built(f As Form)
            For Each t In Kinds.Keys
                ClientForms.Savers(t) = AddressOf SaveDocument
            Next
            ClientForms.Savers("3007") = AddressOf SaveFreight
            ClientForms.Savers("65021") = AddressOf SaveInstallments
            StandInConsole.ClientMenuActions("1284") = AddressOf CancelActive
            If Kinds.ContainsKey(f.TypeEx) Then NewDocument(f)
            If f.TypeEx = "65021" AndAlso pendingParent IsNot Nothing Then InstallmentsFill(f, pendingParent)
        End Sub

        ''' <summary>The client's action of a pressed item of a document form: the freight and installments windows.</summary>
        Friend Shared Function ItemAction(it As Item) As Action
            Dim f = it.Form
            If Not Kinds.ContainsKey(f.TypeEx) Then Return Nothing
            If it.UniqueID = "91" Then Return Sub() FreightOpen(f)
            If it.UniqueID = "171" Then Return Sub() InstallmentsOpen(f)
            Return Nothing
        End Function

        ''' <summary>
        ''' Called when a value changes through an item or cell: on document forms (and 65021) a bound cell is written to
        ''' its data source; the customer or ship-to fills the address; quantity and price give the line total; the
        ''' document type shows its matrix; the last row filled adds an empty one; the totals follow.
        ''' </summary>
        Friend Shared Sub Changed(spec As ItemSpecific)
            Dim f = spec.Item.Form
            If Not Kinds.ContainsKey(f.TypeEx) AndAlso f.TypeEx <> "65021" Then Return
            Using UiGate.Hold()
                If spec.CellOf IsNot Nothing Then
                    CellChanged(f, spec.CellOf)
                ElseIf spec.Item.UniqueID = "4" OrElse spec.Item.UniqueID = "40" Then
                    CustomerAddress(f, spec.Item.UniqueID = "4")
                ElseIf spec.Item.UniqueID = "3" Then
                    Dim service = Header(f).GetValue("DocType", 0).Trim() = "S"
                    f.Items.Item("38").Visible = Not service
                    f.Items.Item("39").Visible = service
                    ClientForms.LoadMatrices(f)
                End If
                If Kinds.ContainsKey(f.TypeEx) Then Totals(f)
            End Using
        End Sub

        Private Shared Function Header(f As Form) As DBDataSource
            Return f.DataSources.DBDataSources.Item(Kinds(f.TypeEx)(0))
        End Function

        Private Shared Function Table(f As Form, suffix As String) As DBDataSource
            Return f.DataSources.DBDataSources.Item(Kinds(f.TypeEx)(1) & suffix)
        End Function

        ''' <summary>An empty document: type items, open, today, the next number of its series, an address record and
        ''' one empty line to type into; status "1" (open); entered in the client (DataSource "I").</summary>
        Private Shared Sub NewDocument(f As Form)
            Dim k = Kinds(f.TypeEx)
            Dim h = Header(f)
            h.InsertRecord(0)
            SetAll(h, 0, "DocType", "I", "DocStatus", "O", "Canceled", "N", "ObjType", k(2), "VATFirst", "N", "Installmnt", "1",
                   "DocDate", Date.Today.ToString("yyyyMMdd"), "DocTotal", "0", "DataSource", "I")
            Dim series = SAPbobsCOM.StandInDb.Query("SELECT ""Series"", ""NextNumber"" FROM ""NNM1"" WHERE ""ObjectCode"" = @p0 ORDER BY ""Series"" LIMIT 1", k(2))
            If series.Rows.Count > 0 Then SetAll(h, 0, "Series", CStr(series.Rows(0)(0)), "DocNum", CStr(series.Rows(0)(1)))
            Table(f, "12").InsertRecord(0)
            Table(f, "1").InsertRecord(0)
            CType(f.Items.Item("81").Specific, ComboBox).Select("1", BoSearchKey.psk_ByValue)
        End Sub

        Private Shared Sub SetAll(ds As DBDataSource, record As Integer, ParamArray pairs() As String)
            For i = 0 To pairs.Length - 2 Step 2
                ds.SetValue(pairs(i), record, pairs(i + 1))
            Next
        End Sub

        Private Shared Sub CellChanged(f As Form, cell As Cell)
            Dim column = cell.Column
            Dim m = column.Matrix
            Dim row = cell.Row
            If column.DataBind.DataBound AndAlso column.DataBind.TableName <> "" Then
                Dim ds = f.DataSources.DBDataSources.Item(column.DataBind.TableName)
                While ds.Size < m.RowCount
                    ds.InsertRecord(ds.Size)
                End While
                ds.SetValue(column.DataBind.Alias, row - 1, cell.Value)
            End If
            If Not Kinds.ContainsKey(f.TypeEx) Then Return
            Dim lines = Table(f, "1")
            Select Case column.UniqueID
                Case "1"
                    If m.Item.UniqueID = "38" AndAlso cell.Value <> "" Then
                        Dim item = SAPbobsCOM.StandInDb.Query("SELECT ""ItemName"" FROM ""OITM"" WHERE ""ItemCode"" = @p0", cell.Value)
                        If item.Rows.Count > 0 AndAlso lines.GetValue("Dscription", row - 1).Trim() = "" Then m.Columns.Item("3").Cells.Item(row).Specific.Value = CStr(item.Rows(0)(0))
                        If lines.GetValue("Quantity", row - 1).Trim() = "" Then m.Columns.Item("11").Cells.Item(row).Specific.Value = "1"
                    End If
                Case "11", "14"
                    m.Columns.Item("21").Cells.Item(row).Specific.Value = Text(Num(lines.GetValue("Quantity", row - 1)) * Num(lines.GetValue("Price", row - 1)))
            End Select
            If row = m.RowCount AndAlso cell.Value <> "" Then
                m.AddRow()
                lines.InsertRecord(lines.Size)
            End If
            ' The items and the services matrix show the same lines: the other one follows.
            CType(f.Items.Item(If(m.Item.UniqueID = "38", "39", "38")).Specific, Matrix).LoadFromDataSource()
        End Sub

        ''' <summary>The customer's name and default ship-to (when the customer changed) and the ship-to's address.</summary>
        Private Shared Sub CustomerAddress(f As Form, customerChanged As Boolean)
            Dim h = Header(f)
            Dim bp = SAPbobsCOM.StandInDb.Query("SELECT ""CardName"", COALESCE(""ShipToDef"", '') FROM ""OCRD"" WHERE ""CardCode"" = @p0", h.GetValue("CardCode", 0).Trim())
            If bp.Rows.Count = 0 Then Return
            h.SetValue("CardName", 0, CStr(bp.Rows(0)(0)))
            If customerChanged Then h.SetValue("ShipToCode", 0, CStr(bp.Rows(0)(1)))
            Dim a = SAPbobsCOM.StandInDb.Query("SELECT COALESCE(""Street"", ''), COALESCE(""City"", ''), COALESCE(""ZipCode"", ''), COALESCE(""County"", ''), " &
                "COALESCE(""State"", ''), COALESCE(""Country"", '') FROM ""CRD1"" WHERE ""CardCode"" = @p0 AND ""Address"" = @p1 AND ""AdresType"" = 'S'",
                h.GetValue("CardCode", 0).Trim(), h.GetValue("ShipToCode", 0).Trim())
            Dim address = Table(f, "12")
            Dim fields = {"StreetS", "CityS", "ZipCodeS", "CountyS", "StateS", "CountryS"}
            For i = 0 To fields.Length - 1
                address.SetValue(fields(i), 0, If(a.Rows.Count = 0, "", CStr(a.Rows(0)(i))))
            Next
        End Sub

        ''' <summary>The client's totals: lines and freight, their tax (VatSum) into the header's VatSum, all into DocTotal.</summary>
        Private Shared Sub Totals(f As Form)
            Dim lines = Table(f, "1"), freight = Table(f, "3")
            Dim lineTotal = 0D, tax = 0D, expenses = 0D
            For i = 0 To lines.Size - 1
                lineTotal += Num(lines.GetValue("LineTotal", i))
                tax += Num(lines.GetValue("VatSum", i))
            Next
            For i = 0 To freight.Size - 1
                expenses += Num(freight.GetValue("LineTotal", i))
                tax += Num(freight.GetValue("VatSum", i))
            Next
            SetAll(Header(f), 0, "TotalExpns", Text(expenses), "VatSum", Text(tax), "DocTotal", Text(lineTotal + expenses + tax))
        End Sub

        ''' <summary>
        ''' "1" on a document: the empty lines are dropped, a document without lines is refused, the totals, the number
        ''' of its series and the lines' open quantity, status "O" and base type -1 where none (adding) and the records
        ''' (header, lines, freight, address, jurisdictions, installments) saved; a cancellation marks the document it
        ''' cancels.
        ''' </summary>
        Private Shared Function SaveDocument(f As Form, adding As Boolean) As String
            Dim k = Kinds(f.TypeEx)
            Dim h = Header(f)
            Dim lines = Table(f, "1")
            For i = lines.Size - 1 To 0 Step -1
                If lines.GetValue("ItemCode", i).Trim() = "" AndAlso lines.GetValue("Dscription", i).Trim() = "" Then lines.RemoveRecord(i)
            Next
            If lines.Size = 0 Then Throw New InvalidOperationException("Document must contain at least one row")
            Totals(f)
            h.SetValue("ObjType", 0, k(2))
            If adding Then
                Dim series = SAPbobsCOM.StandInDb.Query("SELECT ""Series"", ""NextNumber"" FROM ""NNM1"" WHERE ""ObjectCode"" = @p0 ORDER BY ""Series"" LIMIT 1", k(2))
                If series.Rows.Count > 0 Then
                    SetAll(h, 0, "Series", CStr(series.Rows(0)(0)), "DocNum", CStr(series.Rows(0)(1)))
                    SAPbobsCOM.StandInDb.Execute("UPDATE ""NNM1"" SET ""NextNumber"" = ""NextNumber"" + 1 WHERE ""Series"" = @p0", series.Rows(0)(0))
                End If
                For i = 0 To lines.Size - 1
                    SetAll(lines, i, "OpenQty", lines.GetValue("Quantity", i), "LineStatus", "O")
                    If lines.GetValue("BaseType", i).Trim() = "" Then lines.SetValue("BaseType", i, "-1")
                Next
            End If
            Dim tables = f.DataSources.DBDataSources.All.Select(Function(d) d.TableName).ToList()
            Dim key = ClientForms.SaveRecords(f, tables(0), "DocEntry", tables.Skip(1).ToList(), adding, "")
            Dim original As String = Nothing
            If Cancelled.TryGetValue(f, original) Then
                SAPbobsCOM.StandInDb.Execute("UPDATE " & SAPbobsCOM.StandInDb.Q(k(0)) & " SET ""Canceled"" = 'Y' WHERE ""DocEntry"" = @p0", CInt(original))
                Cancelled.Remove(f)
            End If
            Return key
        End Function

        ''' <summary>Menu 1284 on an open saved document: the client turns the form into its cancellation (a copy with
        ''' Canceled "C", a new number, in Add mode) that "1" adds.</summary>
        Private Shared Sub CancelActive()
            Dim f = Application.Current.Forms.ActiveOrNothing
            If f Is Nothing OrElse Not Kinds.ContainsKey(f.TypeEx) OrElse f.Mode <> BoFormMode.fm_OK_MODE Then Throw New InvalidOperationException("cancel: no saved document is active")
            Dim h = Header(f)
            If h.GetValue("Canceled", 0).Trim() <> "N" Then Throw New InvalidOperationException("cancel: the document is cancelled or a cancellation")
            Cancelled(f) = h.GetValue("DocEntry", 0).Trim()
            Dim series = SAPbobsCOM.StandInDb.Query("SELECT ""NextNumber"" FROM ""NNM1"" WHERE ""ObjectCode"" = @p0 ORDER BY ""Series"" LIMIT 1", Kinds(f.TypeEx)(2))
            SetAll(h, 0, "DocEntry", "", "Canceled", "C", "DocDate", Date.Today.ToString("yyyyMMdd"), "DocNum", If(series.Rows.Count = 0, "", CStr(series.Rows(0)(0))))
            For Each suffix In {"1", "3", "12", "4"}
                Dim ds = Table(f, suffix)
                For i = 0 To ds.Size - 1
                    ds.SetValue("DocEntry", i, "")
                Next
            Next
            f.Mode = BoFormMode.fm_ADD_MODE
            Console.WriteLine("{0}: cancellation of document {1} (press 1 to add it)", f.UniqueID, Cancelled(f))
        End Sub

        ''' <summary>Opens the freight form of the document: one row per expense with the document's amounts; the client
        ''' raises its resize as it shows it.</summary>
        Private Shared Sub FreightOpen(doc As Form)
            Dim fr = ClientForms.Open(doc.App, "3007", "")
            If fr Is Nothing Then Return
            Dim freight = Table(doc, "3")
            Using UiGate.Hold()
                Parents(fr) = doc
                Dim m = CType(fr.Items.Item("3").Specific, Matrix)
                For Each e As System.Data.DataRow In SAPbobsCOM.StandInDb.Query("SELECT ""ExpnsCode"", COALESCE(""ExpnsName"", '') FROM ""OEXD"" ORDER BY ""ExpnsCode""").Rows
                    m.AddRow()
                    Dim r = m.RowCount
                    Dim code = CStr(e(0))
                    m.Columns.Item("1").Cells.Item(r).Value = code
                    m.Columns.Item("2").Cells.Item(r).Value = CStr(e(1))
                    For i = 0 To freight.Size - 1
                        If freight.GetValue("ExpnsCode", i).Trim() <> code Then Continue For
                        For Each c In {New String() {"3", "LineTotal"}, New String() {"17", "TaxCode"}, New String() {"18", "VatSum"}}
                            m.Columns.Item(c(0)).Cells.Item(r).Value = freight.GetValue(c(1), i)
                        Next
                        For Each u In {"U_VALRABEX_TAXRATE", "U_VALRABEX_TAXTAXT", "U_VALRABEX_TAXCODE"}
                            m.Columns.Item(u).Cells.Item(r).Value = freight.GetValue(u, i)
                        Next
                    Next
                Next
            End Using
            UserActions.Around(fr, BoEventTypes.et_FORM_RESIZE, "", Nothing)
        End Sub

        ''' <summary>"1" on the freight form: the rows with an amount become the document's freight; the form closes.</summary>
        Private Shared Function SaveFreight(fr As Form, adding As Boolean) As String
            Dim doc As Form = Nothing
            If Not Parents.TryGetValue(fr, doc) OrElse Not doc.IsOpen Then Throw New InvalidOperationException("the freight form's document is not open")
            Parents.Remove(fr)
            Dim m = CType(fr.Items.Item("3").Specific, Matrix)
            Dim freight = Table(doc, "3")
            freight.Clear()
            For r = 1 To m.RowCount
                Dim cell = Function(c As String) m.Columns.Item(c).Cells.Item(r).Value
                If Num(cell("3")) = 0 Then Continue For
                freight.InsertRecord(freight.Size)
                SetAll(freight, freight.Size - 1, "ExpnsCode", cell("1"), "LineTotal", cell("3"), "TaxCode", cell("17"), "VatSum", cell("18"),
                       "U_VALRABEX_TAXRATE", cell("U_VALRABEX_TAXRATE"), "U_VALRABEX_TAXTAXT", cell("U_VALRABEX_TAXTAXT"), "U_VALRABEX_TAXCODE", cell("U_VALRABEX_TAXCODE"))
            Next
            Totals(doc)
            If doc.Mode = BoFormMode.fm_OK_MODE Then doc.Mode = BoFormMode.fm_UPDATE_MODE
            fr.Close()
            Return ""
        End Function

        Private Shared Sub InstallmentsOpen(doc As Form)
            pendingParent = doc
            Try
                ClientForms.Open(doc.App, "65021", "")
            Finally
                pendingParent = Nothing
            End Try
        End Sub

        ''' <summary>The installments form of an A/R invoice: its header, and its installments split evenly (or as saved).</summary>
        Private Shared Sub InstallmentsFill(f As Form, doc As Form)
            Parents(f) = doc
            Dim src = Header(doc)
            Dim dst = f.DataSources.DBDataSources.Item("OINV")
            dst.InsertRecord(0)
            For Each c As System.Data.DataColumn In src.Table.Columns
                dst.SetValue(c.ColumnName, 0, src.GetValue(c.ColumnName, 0))
            Next
            Dim n = Math.Max(1, CInt(Num(src.GetValue("Installmnt", 0))))
            Dim total = Num(src.GetValue("DocTotal", 0))
            Dim rows = f.DataSources.DBDataSources.Item("INV6")
            Dim saved = Table(doc, "6")
            For i = 1 To n
                rows.InsertRecord(rows.Size)
                Dim amount = If(saved.Size = n, Num(saved.GetValue("InsTotal", i - 1)), If(i < n, Math.Round(total / n, 2), total - Math.Round(total / n, 2) * (n - 1)))
                SetAll(rows, i - 1, "InstlmntID", CStr(i), "InsPrcnt", Text(Math.Round(100D / n, 4)), "InsTotal", Text(amount))
            Next
            ClientForms.LoadMatrices(f)
        End Sub

        ''' <summary>"1" on the installments form: its rows become the invoice's installments; the form closes.</summary>
        Private Shared Function SaveInstallments(f As Form, adding As Boolean) As String
            Dim doc As Form = Nothing
            If Not Parents.TryGetValue(f, doc) OrElse Not doc.IsOpen Then Throw New InvalidOperationException("the installments form's invoice is not open")
            Parents.Remove(f)
            Dim rows = f.DataSources.DBDataSources.Item("INV6")
            Dim target = Table(doc, "6")
            target.Clear()
            For i = 0 To rows.Size - 1
                target.InsertRecord(i)
                SetAll(target, i, "InstlmntID", rows.GetValue("InstlmntID", i), "InsPrcnt", rows.GetValue("InsPrcnt", i), "InsTotal", rows.GetValue("InsTotal", i))
            Next
            f.Close()
            Return ""
        End Function

        Private Shared Function Num(text As String) As Decimal
            Dim d As Decimal
            Decimal.TryParse(If(text, "").Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, d)
            Return d
        End Function

        Private Shared Function Text(value As Decimal) As String
            Return value.ToString("0.######", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
