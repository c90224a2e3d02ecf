' Plans the document wizard's target documents from its base documents. Reads each base
' document (DI), groups the base documents as the consolidation options say and fills each target's header,
' dates, lines, freight and user fields. Shared by the standard run (DocGenWizard adds the plans through the DI
' API) and the service-layer run (which posts the same plans).
Imports Valrabex.AvataxLogic.Models
Imports Valrabex.AvataxLogic.Models.Enums

Namespace Global.Valrabex.AvataxLogic

    ''' <summary>
    ''' Build reads each base document once into a BaseRead, and SetKey gives it a key. Reads that
    ''' share a key form one group, and Plan turns each group into one DocGenTargetDocument. Nothing
    ''' is written to the database here.
    ''' </summary>
    Public Class DocGenDocumentBuilder

        ''' <summary>Header tables and caption names of the base and target document types.</summary>
        Friend Shared ReadOnly Tables As New Dictionary(Of Integer, String) From {
            {23, "OQUT"}, {17, "ORDR"}, {15, "ODLN"}, {16, "ORDN"}, {13, "OINV"}, {14, "ORIN"}, {112, "ODRF"}}
        ''' <summary>
        ''' A type missing here is captioned "Document" in Plan.
        ''' </summary>
        Friend Shared ReadOnly Names As New Dictionary(Of Integer, String) From {
            {23, "Sales Quotation"}, {17, "Sales Order"}, {15, "Delivery"}, {16, "Return"}, {13, "A/R Invoice"}, {14, "A/R Credit Memo"}}

        ''' <summary>One base document as read, with the lines and freight it gives the target.</summary>
        Private Class BaseRead
            Public Model As DocGenBaseDocModel
            ''' <summary>
            ''' The base document's object code. On a non-draft document it becomes the lines' base
            ''' type, and SetKey uses it to pick the header table.
            ''' </summary>
            Public ObjType As Integer
            Public IsDraft As Boolean
            Public DocNum As Integer
            Public CardCode As String
            Public NumAtCard As String
            Public ShipToCode As String
            Public Currency As String
            Public DocDate As Date
            Public TaxDate As Date
            Public UserFields As New Dictionary(Of String, Object)
            Public Lines As New List(Of DocGenTargetLine)
            Public Expenses As New List(Of DocGenTargetExpense)
            ''' <summary>
            ''' The business partner of the target document: CardCode, unless business partner
            ''' consolidation finds a consolidating partner.
            ''' </summary>
            Public TargetCard As String
            ''' <summary>
            ''' Reads with equal keys become one target document.
            ''' </summary>
            Public Key As String
        End Class

        ''' <summary>
        ''' The target documents for <paramref name="baseDocs"/>: one per base document, or one per consolidation
        ''' group. A base document that cannot be read or gives no line gets ProcessMessage and is left out.
        ''' </summary>
        Public Shared Function Build(target As DocGenTargetModel, options As DocGenProcessModel, baseDocs As IEnumerable(Of DocGenBaseDocModel)) As List(Of DocGenTargetDocument)
            ' Reads keep the order of baseDocs. GroupBy keeps the order in which keys first appear
            ' and the order within each group, so the earliest base document of a group gives the
            ' header.
            Dim reads As New List(Of BaseRead)
            For Each bd In baseDocs
                Try
                    Dim r = Read(bd, options)
                    If r IsNot Nothing Then reads.Add(r)
                Catch ex As Exception
                    ' Only a thrown exception sets ProcessSucceed to False; when Read returns
                    ' Nothing it sets just the message.
                    bd.ProcessSucceed = False
                    bd.ProcessMessage = ex.Message
                End Try
            Next

            Dim result As New List(Of DocGenTargetDocument)
            ' Example with default consolidation: A and B for C1 in USD and D for C2 in USD give
            ' two keys, so two targets result: one from A and B, one from D.
            For Each group In reads.GroupBy(Function(r) r.Key)
                result.Add(Plan(target, options, group.ToList()))
            Next
            Return result
        End Function

        ' Reads one base document; Nothing (with the model's message set) when it cannot be used.
        Private Shared Function Read(bd As DocGenBaseDocModel, options As DocGenProcessModel) As BaseRead
            ' The model's DocType chooses between the draft object and the document object. The
            ' Finally releases it on every path, including the early Returns.
            Dim doc As SAPbobsCOM.Documents = Globals.SBOCompany.GetBusinessObject(bd.DocType)
            Try
                If Not doc.GetByKey(bd.BaseDocEntry) Then
                    bd.ProcessMessage = "Base document " & bd.BaseDocEntry & " not found: " & Globals.SBOCompany.GetLastErrorDescription()
                    Return Nothing
                End If
                Dim r As New BaseRead With {.Model = bd, .IsDraft = bd.DocType = SAPbobsCOM.BoObjectTypes.oDrafts, .ObjType = CInt(doc.DocObjectCode), .DocNum = doc.DocNum,
                    .CardCode = doc.CardCode, .NumAtCard = doc.NumAtCard, .ShipToCode = doc.ShipToCode, .Currency = doc.DocCurrency,
                    .DocDate = doc.DocDate, .TaxDate = doc.TaxDate}
                ' Checked after the header is copied so the message can show DocNum.
                If doc.DocumentStatus = SAPbobsCOM.BoStatus.bost_Close Then
                    bd.ProcessMessage = "Base document " & r.DocNum & " is closed"
                    Return Nothing
                End If

                ' Lines: a document's open lines give their open quantity and link to themselves; a draft's lines
                ' give their quantity and keep their own base link.
                For i = 0 To doc.Lines.Count - 1
                    doc.Lines.SetCurrentLine(i)
                    Dim l As New DocGenTargetLine With {.ItemCode = doc.Lines.ItemCode, .Price = doc.Lines.Price, .TaxCode = doc.Lines.TaxCode,
                                                        .WarehouseCode = doc.Lines.WarehouseCode}
                    If r.IsDraft Then
                        l.Quantity = doc.Lines.Quantity
                        If doc.Lines.BaseType > 0 Then
                            l.BaseType = doc.Lines.BaseType : l.BaseEntry = doc.Lines.BaseEntry : l.BaseLine = doc.Lines.BaseLine
                        End If
                    Else
                        ' Closed lines are skipped. For example, a line of 10 with 4 already
                        ' copied gives 6.
                        If doc.Lines.LineStatus = SAPbobsCOM.BoStatus.bost_Close Then Continue For
                        l.Quantity = doc.Lines.RemainingOpenQuantity
                        ' The link points at this base document's own line (BaseEntry and
                        ' LineNum).
                        l.BaseType = r.ObjType : l.BaseEntry = bd.BaseDocEntry : l.BaseLine = doc.Lines.LineNum
                    End If
                    ' Lines with quantity 0 are kept unless PreventLinesQtyZero is set.
                    If l.Quantity = 0 AndAlso options.PreventLinesQtyZero Then Continue For
                    r.Lines.Add(l)
                Next
                ' A document whose lines are all closed, or all zero and dropped, gets no target.
                If r.Lines.Count = 0 Then
                    bd.ProcessMessage = "Base document " & r.DocNum & " has no line to copy"
                    Return Nothing
                End If

                ' Freight: all of it, but the add-on's own tax freight only when asked; then the UDF amounts.
                For i = 0 To doc.Expenses.Count - 1
                    doc.Expenses.SetCurrentLine(i)
                    Dim code = doc.Expenses.ExpenseCode
                    ' Expense code 0 marks an empty freight row.
                    If code = 0 Then Continue For
                    ' Compared as text with the trimmed setting, so a setting of " 5 " matches
                    ' expense code 5.
                    If Not options.CopyAvataxFreights AndAlso CStr(code) = AvataxSettings.AvataxFreightCode.Trim Then Continue For
                    r.Expenses.Add(New DocGenTargetExpense With {.ExpenseCode = code, .LineTotal = doc.Expenses.LineTotal, .TaxCode = doc.Expenses.TaxCode})
                Next
                ' Both options may use the same freight code; Plan later sums the amounts per
                ' code.
                If options.ConsolidateUdfToFreight Then AddUdfFreight(doc, r, options.ConsolidateUdfToFreight_UDF, options.ConsolidateUdfToFreight_FreightCode)
                If options.ConsolidateUdfToFreight2 Then AddUdfFreight(doc, r, options.ConsolidateUdfToFreight_UDF2, options.ConsolidateUdfToFreight_FreightCode2)

                ' Header user fields; the add-on's own ones describe the base document's tax and stay behind.
                If options.UpdateUDFsFromBaseDocs Then
                    For i = 0 To doc.UserFields.Fields.Count - 1
                        Dim f = doc.UserFields.Fields.Item(i)
                        If f.Name.StartsWith("U_VALRABEX_", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim v = f.Value
                        ' Nothing, empty strings and dates before 1901 count as unset and are not
                        ' copied.
                        If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") OrElse (TypeOf v Is Date AndAlso CDate(v).Year < 1901) Then Continue For
                        r.UserFields(f.Name) = v
                    Next
                End If

                SetKey(r, options)
                Return r
            Finally
                Globals.ReleaseObject(doc)
            End Try
        End Function

        ' The base document's amount in a header user field, as freight of the given code.
        Private Shared Sub AddUdfFreight(doc As SAPbobsCOM.Documents, r As BaseRead, udf As String, freightCode As String)
            ' Without a field name, or with a freight code that is not a positive number, nothing
            ' is added.
            If String.IsNullOrEmpty(udf) OrElse Val(freightCode) <= 0 Then Exit Sub
            ' The field name is accepted with or without its prefix, so "Total" reads U_Total.
            Dim name = If(udf.StartsWith("U_", StringComparison.OrdinalIgnoreCase), udf, "U_" & udf)
            ' Val reads only a leading number, so a non-numeric value gives 0 and adds no freight.
            Dim amount = Val(CStr(doc.UserFields.Fields.Item(name).Value))
            If amount <> 0 Then r.Expenses.Add(New DocGenTargetExpense With {.ExpenseCode = CInt(Val(freightCode)), .LineTotal = amount})
        End Sub

        ' The consolidation key: unique without consolidation; else the customer (its consolidating business
        ' partner with business partner consolidation), currency and the chosen fields.
        Private Shared Sub SetKey(r As BaseRead, options As DocGenProcessModel)
            r.TargetCard = r.CardCode
            ' Without any consolidation option, row and entry make each base document a group of
            ' its own.
            If Not (options.ConsolidateDefault OrElse options.ConsolidateBP OrElse options.ConsolidateOptional) Then
                r.Key = "#" & r.Model.Row & "#" & r.Model.BaseDocEntry
                Exit Sub
            End If
            If options.ConsolidateBP Then
                Dim rs = Globals.RunQuery("DocGenWizardCardInfo", r.CardCode)
                Try
                    ' The consolidating partner replaces the card only when FatherType is "D" and
                    ' FatherCard is not blank.
                    If rs.RecordCount > 0 AndAlso CStr(rs.Fields.Item("FatherType").Value).Trim = "D" AndAlso CStr(rs.Fields.Item("FatherCard").Value).Trim <> "" Then
                        r.TargetCard = CStr(rs.Fields.Item("FatherCard").Value).Trim
                    End If
                Finally
                    Globals.ReleaseObject(rs)
                End Try
            End If
            ' Card and currency are always in the key, so documents in different currencies never
            ' merge.
            Dim parts As New List(Of String) From {r.TargetCard, r.Currency}
            If options.ConsolidateShipTo Then parts.Add(r.ShipToCode)
            If options.ConsolidateNumAtCard Then parts.Add(r.NumAtCard)
            If options.ConsolidateOptional Then
                For Each field In {options.Consby1, options.Consby2, options.Consby3, options.Consby4}
                    If String.IsNullOrEmpty(field) Then Continue For
                    ' The field is read from the base document's header table; drafts are read
                    ' from ODRF.
                    Dim rs = Globals.RunQuery("DocGenWizardBaseDocField", field, Tables(If(r.IsDraft, 112, r.ObjType)), r.Model.BaseDocEntry)
                    Dim v As String
                    Try
                        v = If(rs.RecordCount > 0, CStr(rs.Fields.Item(0).Value).Trim, "")
                    Finally
                        Globals.ReleaseObject(rs)
                    End Try
                    ' A blank field under NoConsBlank takes the document out of consolidation with
                    ' its own unique key.
                    If v = "" AndAlso options.NoConsBlank Then
                        r.Key = "#" & r.Model.Row & "#" & r.Model.BaseDocEntry
                        Exit Sub
                    End If
                    parts.Add(v)
                Next
            End If
            ' The NUL separator keeps part boundaries distinct, so "AB"+"C" and "A"+"BC" give
            ' different keys.
            r.Key = String.Join(ChrW(0), parts)
        End Sub

        ' One target document from a group of base documents (the first gives the header).
        Private Shared Function Plan(target As DocGenTargetModel, options As DocGenProcessModel, group As List(Of BaseRead)) As DocGenTargetDocument
            Dim first = group(0)
            Dim d As New DocGenTargetDocument With {.ObjectType = target.TargetDoc, .IsDraft = target.IsDraft, .ReserveInvoice = target.IsReserveInvoice,
                .CardCode = first.TargetCard, .DocCurrency = first.Currency, .Series = target.Series}
            ' NumAtCard is set only when every base document in the group has the same one.
            If group.All(Function(g) g.NumAtCard = first.NumAtCard) Then d.NumAtCard = first.NumAtCard
            ' The ship-to code is copied only when it is the same across the group and the target
            ' card is the base document's own card.
            If group.All(Function(g) g.ShipToCode = first.ShipToCode) AndAlso first.TargetCard = first.CardCode Then d.ShipToCode = first.ShipToCode

            ' In CurrentDate mode, the dates come from the group's first base document.
            If target.PostingDateMode = DocDateModeType.CurrentDate Then
                d.DocDate = first.DocDate
                d.TaxDate = first.TaxDate
            Else
                ' An unset posting date becomes today, and an unset document date becomes the
                ' posting date.
                d.DocDate = If(IsSet(target.PostingDate), target.PostingDate.Date, Date.Today)
                d.TaxDate = If(IsSet(target.DocumentDate), target.DocumentDate.Date, d.DocDate)
            End If
            ' With 30 term days: the first case gives today + 30, the second gives the first base
            ' document's DocDate + 30, and the third gives the target's DocDate + 30. The terms
            ' are those of the target card.
            Select Case target.DocDueDateMode
                Case DocDueDateModeType.AddTargetTemplatePaymentTermDays
                    d.DocDueDate = Date.Today.AddDays(TermDays(d.CardCode))
                Case DocDueDateModeType.AddDocumentDateDays
                    d.DocDueDate = first.DocDate.AddDays(TermDays(d.CardCode))
                Case DocDueDateModeType.UseTargetTemplateAsDueDate
                    d.DocDueDate = d.DocDate.AddDays(TermDays(d.CardCode))
                Case Else
                    ' Any other mode uses the given due date, or the posting date when none is
                    ' set.
                    d.DocDueDate = If(IsSet(target.DocDueDate), target.DocDueDate.Date, d.DocDate)
            End Select

            If options.AddCaption Then
                Dim caption = "Based on " & String.Join(", ", group.Select(Function(g) If(g.IsDraft, "Draft ", "") & If(Names.ContainsKey(g.ObjType), Names(g.ObjType), "Document") & " " & g.DocNum)) & "."
                ' A caption over 254 characters is cut to 251 characters plus "...", exactly 254.
                d.Comments = If(caption.Length > 254, caption.Substring(0, 251) & "...", caption)
            End If
            If options.UpdateUDFsFromBaseDocs Then
                ' User fields come only from the first base document.
                For Each kv In first.UserFields
                    d.UserFields(kv.Key) = kv.Value
                Next
            End If
            For Each g In group
                d.Sources.Add(g.Model)
                ' Lines are appended per base document in group order, never merged.
                d.Lines.AddRange(g.Lines)
                For Each x In g.Expenses
                    ' Freight merges by expense code. For example, code 5 of 10 and 15 gives one
                    ' expense of 25, with the first tax code that is not empty.
                    Dim same = d.Expenses.FirstOrDefault(Function(e) e.ExpenseCode = x.ExpenseCode)
                    If same Is Nothing Then
                        ' A new object is added so the later summing leaves the BaseRead's expense
                        ' unchanged.
                        d.Expenses.Add(New DocGenTargetExpense With {.ExpenseCode = x.ExpenseCode, .LineTotal = x.LineTotal, .TaxCode = x.TaxCode})
                    Else
                        same.LineTotal += x.LineTotal
                        If same.TaxCode = "" Then same.TaxCode = x.TaxCode
                    End If
                Next
            Next
            Return d
        End Function

        Private Shared Function IsSet(d As Date) As Boolean
            ' A year of 1900 or earlier, such as that of a default Date, counts as unset.
            Return d.Year > 1900
        End Function

        ' Days of the customer's payment terms (0 without terms).
        Private Shared Function TermDays(cardCode As String) As Integer
            Dim rs = Globals.RunQuery("DocGenWizardCardInfo", cardCode)
            Try
                ' Without a customer row the term is 0 days, so the due date equals its start
                ' date.
                Return If(rs.RecordCount > 0, CInt(rs.Fields.Item("ExtraDays").Value), 0)
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Function

    End Class

End Namespace
