' Stand-in for the ERP's DI API: Documents, the sales documents (O*, lines *1, freight *3, addresses *12) and their
' drafts (ODRF) on PostgreSQL: read one by key, add one (lines copied from base lines, numbered from its series,
' totals with tax by the tax code's rate), update, close, remove a draft.
Imports System.Data
Imports System.Globalization
Imports Npgsql

Namespace SAPbobsCOM

    Public Class Documents
        Private ReadOnly _company As Company
        Private ReadOnly _kind As String       ' table stem: "RDR" for ORDR, RDR1, RDR3, RDR12
        Private ReadOnly _objType As Integer   ' the object's type; 112 for drafts (their kind is DocObjectCode)
        Private _loaded As Boolean

        ' Column values of the header, the lines and the freight rows (names as the tables spell them).
        Friend ReadOnly Header As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly LineRows As New List(Of Dictionary(Of String, Object))
        Friend ReadOnly ExpenseRows As New List(Of Dictionary(Of String, Object))

        Public ReadOnly Property Lines As Document_Lines
        Public ReadOnly Property Expenses As DocumentsAdditionalExpenses
        Public ReadOnly Property UserFields As UserFields

        ' Object type -> table stem.
        Friend Shared ReadOnly Kinds As New Dictionary(Of Integer, String) From {
            {23, "QUT"}, {17, "RDR"}, {15, "DLN"}, {16, "RDN"}, {13, "INV"}, {14, "RIN"}, {203, "DPI"}, {234000031, "RRR"}, {112, "DRF"}}

        Friend Sub New(company As Company, kind As BoObjectTypes)
            _company = company
            _objType = CInt(kind)
            _kind = Kinds(_objType)
            LineRows.Add(NewRow())
            ExpenseRows.Add(NewRow())
            Lines = New Document_Lines(Me)
            Expenses = New DocumentsAdditionalExpenses(Me)
            UserFields = New UserFields(Function() Header, "O" & _kind)
        End Sub

        Private Shared Function NewRow() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Function

        Friend ReadOnly Property LineTable As String
            Get
                Return _kind & "1"
            End Get
        End Property

        Friend ReadOnly Property ExpenseTable As String
            Get
                Return _kind & "3"
            End Get
        End Property

#Region "Header"
        Public ReadOnly Property DocEntry As Integer
            Get
                Return Int(Header, "DocEntry")
            End Get
        End Property

        Public ReadOnly Property DocNum As Integer
            Get
                Return Int(Header, "DocNum")
            End Get
        End Property

        ' The document's kind: for a draft the kind of document it will become, else the object's own type.
        Public Property DocObjectCode As BoObjectTypes
            Get
                If _objType <> 112 Then Return CType(_objType, BoObjectTypes)
                Return CType(Int(Header, "ObjType"), BoObjectTypes)
            End Get
            Set(v As BoObjectTypes)
                If _objType = 112 Then Header("ObjType") = CStr(CInt(v))
            End Set
        End Property

        Public Property CardCode As String
            Get
                Return Str(Header, "CardCode")
            End Get
            Set(v As String)
                Header("CardCode") = v
            End Set
        End Property

        Public ReadOnly Property CardName As String
            Get
                Return Str(Header, "CardName")
            End Get
        End Property

        Public Property NumAtCard As String
            Get
                Return Str(Header, "NumAtCard")
            End Get
            Set(v As String)
                Header("NumAtCard") = v
            End Set
        End Property

        Public Property ShipToCode As String
            Get
                Return Str(Header, "ShipToCode")
            End Get
            Set(v As String)
                Header("ShipToCode") = v
            End Set
        End Property

        Public Property PayToCode As String
            Get
                Return Str(Header, "PayToCode")
            End Get
            Set(v As String)
                Header("PayToCode") = v
            End Set
        End Property

        Public Property Comments As String
            Get
                Return Str(Header, "Comments")
            End Get
            Set(v As String)
                Header("Comments") = v
            End Set
        End Property

        Public Property DocCurrency As String
            Get
                Return Str(Header, "DocCur")
            End Get
            Set(v As String)
                Header("DocCur") = v
            End Set
        End Property

        ' Posting date.
        Public Property DocDate As Date
            Get
                Return Dat(Header, "DocDate")
            End Get
            Set(v As Date)
                Header("DocDate") = v.Date
            End Set
        End Property

        Public Property DocDueDate As Date
            Get
                Return Dat(Header, "DocDueDate")
            End Get
            Set(v As Date)
                Header("DocDueDate") = v.Date
            End Set
        End Property

        ' Document date.
        Public Property TaxDate As Date
            Get
                Return Dat(Header, "TaxDate")
            End Get
            Set(v As Date)
                Header("TaxDate") = v.Date
            End Set
        End Property

        Public Property Series As Integer
            Get
                Return Int(Header, "Series")
            End Get
            Set(v As Integer)
                Header("Series") = v
            End Set
        End Property

        ' An A/R reserve invoice ("isIns").
        Public Property ReserveInvoice As BoYesNoEnum
            Get
                Return If(Str(Header, "isIns") = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            End Get
            Set(v As BoYesNoEnum)
                Header("isIns") = If(v = BoYesNoEnum.tYES, "Y", "N")
            End Set
        End Property

        Public ReadOnly Property DocumentStatus As BoStatus
            Get
                Return If(Str(Header, "DocStatus") = "C", BoStatus.bost_Close, BoStatus.bost_Open)
            End Get
        End Property

        Public ReadOnly Property DocTotal As Double
            Get
                Return Dbl(Header, "DocTotal")
            End Get
        End Property

        Public ReadOnly Property VatSum As Double
            Get
                Return Dbl(Header, "VatSum")
            End Get
        End Property
#End Region

#Region "Read"
        ' Loads the document with the key (header, lines, freight); False when there is none.
        Public Function GetByKey(key As Integer) As Boolean
            Dim h = StandInDb.Query("SELECT * FROM " & StandInDb.Q("O" & _kind) & " WHERE ""DocEntry"" = @p0", key)
            If h.Rows.Count = 0 Then
                _company.Fail(-2028, "No matching records found (O" & _kind & " " & key & ")")
                Return False
            End If
            Header.Clear()
            Fill(Header, h.Rows(0))
            LineRows.Clear()
            For Each r As DataRow In StandInDb.Query("SELECT * FROM " & StandInDb.Q(LineTable) & " WHERE ""DocEntry"" = @p0 ORDER BY ""LineNum""", key).Rows
                Dim row = NewRow()
                Fill(row, r)
                LineRows.Add(row)
            Next
            ExpenseRows.Clear()
            For Each r As DataRow In StandInDb.Query("SELECT * FROM " & StandInDb.Q(ExpenseTable) & " WHERE ""DocEntry"" = @p0 ORDER BY ""LineNum""", key).Rows
                Dim row = NewRow()
                Fill(row, r)
                ExpenseRows.Add(row)
            Next
            Lines.SetCurrentLine(0)
            Expenses.SetCurrentLine(0)
            _loaded = True
            Return True
        End Function

        Private Shared Sub Fill(row As Dictionary(Of String, Object), r As DataRow)
            For Each c As DataColumn In r.Table.Columns
                row(c.ColumnName) = If(IsDBNull(r(c)), Nothing, r(c))
            Next
        End Sub
#End Region

#Region "Add"
        ' Adds the document: the lines that name an item or a base line (a base line fills what the line leaves
        ' unset and, unless this is a draft, gives up the quantity; a base document without open lines closes),
        ' the freight rows with a code, numbering from the series (or the kind's first series), tax by the tax
        ' code's rate (OSTC), addresses from the business partner's. 0 when done, otherwise non-zero with the
        ' company's last error set.
        Public Function Add() As Integer
            If _loaded Then Return _company.Fail(-5001, "The document exists already; use Update")
            Dim kindCode = CInt(DocObjectCode)
            If _objType = 112 AndAlso Not Kinds.ContainsKey(kindCode) Then Return _company.Fail(-5002, "Draft: DocObjectCode is not a sales document type")
            Try
                Using cn As New NpgsqlConnection(StandInDb.ConnectionString)
                    cn.Open()
                    Using tx = cn.BeginTransaction()
                        Dim result = AddIn(cn, kindCode)
                        If result = 0 Then tx.Commit()
                        Return result
                    End Using
                End Using
            Catch ex As NpgsqlException
                Return _company.Fail(-5099, "O" & _kind & ": " & ex.Message)
            End Try
        End Function

        Private Function AddIn(cn As NpgsqlConnection, kindCode As Integer) As Integer
            Dim isDraft = _objType = 112
            Dim bp = Rows(cn, "SELECT T0.""CardName"", T0.""ShipToDef"", T0.""BillToDef"", T0.""Currency"", COALESCE(T1.""ExtraDays"", 0) " &
                              "FROM ""OCRD"" T0 LEFT JOIN ""OCTG"" T1 ON T1.""GroupNum"" = T0.""GroupNum"" WHERE T0.""CardCode"" = @p0", CardCode)
            If bp.Rows.Count = 0 Then Return _company.Fail(-5010, "Invalid BP code '" & CardCode & "'")
            Dim b = bp.Rows(0)

            ' Lines: complete them from their base lines and the item master.
            Dim docLines = LineRows.Where(Function(l) Str(l, "ItemCode") <> "" OrElse IsBased(l)).ToList()
            If docLines.Count = 0 Then Return _company.Fail(-5011, "The document has no lines")
            Dim consumed As New List(Of Object())   ' base table stem, base entry, base line, quantity
            For Each l In docLines
                If IsBased(l) Then
                    Dim baseKind As String = Nothing
                    If Not Kinds.TryGetValue(Int(l, "BaseType"), baseKind) OrElse baseKind = "DRF" Then Return _company.Fail(-5012, "Invalid base document type " & Int(l, "BaseType"))
                    Dim bl = Rows(cn, "SELECT * FROM " & StandInDb.Q(baseKind & "1") & " WHERE ""DocEntry"" = @p0 AND ""LineNum"" = @p1", Int(l, "BaseEntry"), Int(l, "BaseLine"))
                    If bl.Rows.Count = 0 Then Return _company.Fail(-5013, "Base document line not found (" & baseKind & "1 " & Int(l, "BaseEntry") & "/" & Int(l, "BaseLine") & ")")
                    Dim r = bl.Rows(0)
                    For Each col In {"ItemCode", "Dscription", "Price", "TaxCode", "WhsCode", "ShipToCode"}
                        If Not l.ContainsKey(col) OrElse l(col) Is Nothing Then l(col) = If(IsDBNull(r(col)), Nothing, r(col))
                    Next
                    Dim open = If(IsDBNull(r("OpenQty")), 0.0, CDbl(r("OpenQty")))
                    If Not l.ContainsKey("Quantity") Then l("Quantity") = open
                    If Not isDraft Then
                        If CStr(r("LineStatus")) = "C" Then Return _company.Fail(-5014, "Base document line is closed (" & baseKind & "1 " & Int(l, "BaseEntry") & "/" & Int(l, "BaseLine") & ")")
                        If Dbl(l, "Quantity") > open + 0.000001 Then Return _company.Fail(-5015, "Quantity exceeds the open quantity of the base line (" & open & ")")
                        consumed.Add(New Object() {baseKind, Int(l, "BaseEntry"), Int(l, "BaseLine"), Dbl(l, "Quantity")})
                    End If
                End If
                Dim item = Rows(cn, "SELECT ""ItemName"" FROM ""OITM"" WHERE ""ItemCode"" = @p0", Str(l, "ItemCode"))
                If item.Rows.Count = 0 Then Return _company.Fail(-5016, "Invalid item code '" & Str(l, "ItemCode") & "'")
                If Str(l, "Dscription") = "" Then l("Dscription") = item.Rows(0)(0)
            Next
            Dim docExpenses = ExpenseRows.Where(Function(x) Int(x, "ExpnsCode") > 0).ToList()
            For Each x In docExpenses
                If Rows(cn, "SELECT 1 FROM ""OEXD"" WHERE ""ExpnsCode"" = @p0", Int(x, "ExpnsCode")).Rows.Count = 0 Then Return _company.Fail(-5017, "Invalid freight code " & Int(x, "ExpnsCode"))
            Next

            ' Numbering.
            Dim seriesRows As DataTable
            If Series > 0 Then
                seriesRows = Rows(cn, "SELECT ""Series"", ""ObjectCode"", ""NextNumber"" FROM ""NNM1"" WHERE ""Series"" = @p0 FOR UPDATE", Series)
                If seriesRows.Rows.Count = 0 OrElse CStr(seriesRows.Rows(0)(1)) <> CStr(kindCode) Then Return _company.Fail(-5018, "Series " & Series & " is not a series of object " & kindCode)
            Else
                seriesRows = Rows(cn, "SELECT ""Series"", ""ObjectCode"", ""NextNumber"" FROM ""NNM1"" WHERE ""ObjectCode"" = @p0 AND ""Locked"" <> 'Y' ORDER BY ""Series"" LIMIT 1 FOR UPDATE", CStr(kindCode))
                If seriesRows.Rows.Count = 0 Then Return _company.Fail(-5019, "No numbering series for object " & kindCode)
                Header("Series") = CInt(seriesRows.Rows(0)(0))
            End If
            Dim numbering = seriesRows
            If isDraft Then
                numbering = Rows(cn, "SELECT ""Series"", ""ObjectCode"", ""NextNumber"" FROM ""NNM1"" WHERE ""ObjectCode"" = '112' ORDER BY ""Series"" LIMIT 1 FOR UPDATE")
                If numbering.Rows.Count = 0 Then Return _company.Fail(-5019, "No numbering series for drafts")
            End If
            Dim docNum = CInt(numbering.Rows(0)(2))
            Exec(cn, "UPDATE ""NNM1"" SET ""NextNumber"" = ""NextNumber"" + 1 WHERE ""Series"" = @p0", CInt(numbering.Rows(0)(0)))
            ' This stub takes the new DocEntry as one above the table's highest key, so removing
            ' the last draft frees its key for the next one; the ERP instead draws document keys
            ' from its object numbering (ONNM), which keeps counting up.
            Dim entry = CInt(Rows(cn, "SELECT COALESCE(MAX(""DocEntry""), 0) + 1 FROM " & StandInDb.Q("O" & _kind)).Rows(0)(0))

            ' Header defaults.
            Dim today = DateTime.Today
            If Dat(Header, "DocDate") = Date.MinValue Then Header("DocDate") = today
            If Dat(Header, "TaxDate") = Date.MinValue Then Header("TaxDate") = Header("DocDate")
            If Dat(Header, "DocDueDate") = Date.MinValue Then Header("DocDueDate") = CDate(Header("DocDate")).AddDays(CInt(b(4)))
            If ShipToCode = "" AndAlso Not IsDBNull(b(1)) Then Header("ShipToCode") = b(1)
            If PayToCode = "" AndAlso Not IsDBNull(b(2)) Then Header("PayToCode") = b(2)
            If DocCurrency = "" Then
                Header("DocCur") = If(IsDBNull(b(3)) OrElse CStr(b(3)) = "" OrElse CStr(b(3)) = "##", Rows(cn, "SELECT ""MainCurncy"" FROM ""OADM"" LIMIT 1").Rows(0)(0), b(3))
            End If
            Header("DocEntry") = entry
            Header("DocNum") = docNum
            Header("ObjType") = CStr(kindCode)
            Header("DataSource") = "O"
            Header("CardName") = b(0)
            Header("DocStatus") = "O"
            Header("UserSign") = StandInDb.CurrentUserId()
            Header("CreateDate") = today

            ' Totals.
            Dim lineSum = 0.0, expSum = 0.0, vat = 0.0
            For Each l In docLines
                ' This stub always rounds line totals and tax to two places, whatever the
                ' company's settings; the ERP rounds amounts to the number of decimals set for
                ' amounts in its general settings.
                l("LineTotal") = Math.Round(Dbl(l, "Quantity") * Dbl(l, "Price"), 2)
                l("VatPrcnt") = TaxRate(cn, Str(l, "TaxCode"))
                l("VatSum") = Math.Round(CDbl(l("LineTotal")) * CDbl(l("VatPrcnt")) / 100, 2)
                lineSum += CDbl(l("LineTotal"))
                vat += CDbl(l("VatSum"))
            Next
            For Each x In docExpenses
                x("VatSum") = Math.Round(Dbl(x, "LineTotal") * TaxRate(cn, Str(x, "TaxCode")) / 100, 2)
                expSum += Dbl(x, "LineTotal")
                vat += CDbl(x("VatSum"))
            Next
            Header("TotalExpns") = expSum
            Header("VatSum") = vat
            Header("DocTotal") = lineSum + expSum + vat

            ' Rows.
            Dim r0 = Insert(cn, "O" & _kind, Header)
            If r0 <> 0 Then Return r0
            For i = 0 To docLines.Count - 1
                Dim l = docLines(i)
                l("DocEntry") = entry : l("LineNum") = i : l("VisOrder") = i : l("ObjType") = CStr(kindCode)
                l("OpenQty") = l("Quantity") : l("LineStatus") = "O"
                If Not l.ContainsKey("BaseType") OrElse l("BaseType") Is Nothing Then l("BaseType") = -1
                Dim r1 = Insert(cn, LineTable, l)
                If r1 <> 0 Then Return r1
            Next
            For i = 0 To docExpenses.Count - 1
                Dim x = docExpenses(i)
                x("DocEntry") = entry : x("LineNum") = i : x("ObjType") = CStr(kindCode)
                Dim r3 = Insert(cn, ExpenseTable, x)
                If r3 <> 0 Then Return r3
            Next
            Exec(cn, "INSERT INTO " & StandInDb.Q(_kind & "12") & " (""DocEntry"", ""ObjectType"", " &
                     """StreetS"", ""StreetNoS"", ""BlockS"", ""BuildingS"", ""CityS"", ""ZipCodeS"", ""CountyS"", ""StateS"", ""CountryS"", " &
                     """StreetB"", ""StreetNoB"", ""BlockB"", ""BuildingB"", ""CityB"", ""ZipCodeB"", ""CountyB"", ""StateB"", ""CountryB"") " &
                     "SELECT @p0, @p1, S.""Street"", S.""StreetNo"", S.""Block"", S.""Building"", S.""City"", S.""ZipCode"", S.""County"", S.""State"", S.""Country"", " &
                     "B.""Street"", B.""StreetNo"", B.""Block"", B.""Building"", B.""City"", B.""ZipCode"", B.""County"", B.""State"", B.""Country"" " &
                     "FROM (SELECT 1) D LEFT JOIN ""CRD1"" S ON S.""CardCode"" = @p2 AND S.""AdresType"" = 'S' AND S.""Address"" = @p3 " &
                     "LEFT JOIN ""CRD1"" B ON B.""CardCode"" = @p2 AND B.""AdresType"" = 'B' AND B.""Address"" = @p4",
                 entry, CStr(kindCode), CardCode, ShipToCode, PayToCode)

            ' The base lines give up the copied quantity; a base document without open lines is closed.
            For Each c In consumed
                Exec(cn, "UPDATE " & StandInDb.Q(CStr(c(0)) & "1") & " SET ""OpenQty"" = ""OpenQty"" - @p2, ""TargetType"" = @p3, ""TrgetEntry"" = @p4, " &
                         """LineStatus"" = CASE WHEN ""OpenQty"" - @p2 <= 0 THEN 'C' ELSE ""LineStatus"" END WHERE ""DocEntry"" = @p0 AND ""LineNum"" = @p1",
                     c(1), c(2), CDec(c(3)), kindCode, entry)
            Next
            For Each g In consumed.Select(Function(c) New With {Key .Kind = CStr(c(0)), Key .Entry = CInt(c(1))}).Distinct()
                Exec(cn, "UPDATE " & StandInDb.Q("O" & g.Kind) & " SET ""DocStatus"" = 'C' WHERE ""DocEntry"" = @p0 AND NOT EXISTS " &
                         "(SELECT 1 FROM " & StandInDb.Q(g.Kind & "1") & " WHERE ""DocEntry"" = @p0 AND ""LineStatus"" = 'O')", g.Entry)
            Next
            _company.NewObjectKey = CStr(entry)
            Return 0
        End Function

        Private Shared Function IsBased(l As Dictionary(Of String, Object)) As Boolean
            Return Int(l, "BaseType") > 0 AndAlso Int(l, "BaseEntry") > 0
        End Function

        Private Shared Function TaxRate(cn As NpgsqlConnection, code As String) As Double
            If code = "" Then Return 0
            Dim dt = Rows(cn, "SELECT ""Rate"" FROM ""OSTC"" WHERE ""Code"" = @p0", code)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
            Return CDbl(dt.Rows(0)(0))
        End Function
#End Region

#Region "Update, Close, Remove"
        ' Writes the loaded document back: header fields and user fields, the lines (changed ones by LineNum, new
        ' ones added) and the freight rows, with the totals recomputed. Base lines are not touched again.
        Public Function Update() As Integer
            If Not _loaded Then Return _company.Fail(-5020, "No document loaded (GetByKey)")
            If DocumentStatus = BoStatus.bost_Close Then Return _company.Fail(-5021, "Document is closed")
            Try
                Using cn As New NpgsqlConnection(StandInDb.ConnectionString)
                    cn.Open()
                    Using tx = cn.BeginTransaction()
                        Dim entry = DocEntry
                        Dim docLines = LineRows.Where(Function(l) Str(l, "ItemCode") <> "").ToList()
                        Dim lineSum = 0.0, expSum = 0.0, vat = 0.0
                        Dim nextLine = docLines.Where(Function(l) l.ContainsKey("LineNum") AndAlso l("LineNum") IsNot Nothing).Select(Function(l) Int(l, "LineNum") + 1).DefaultIfEmpty(0).Max()
                        For Each l In docLines
                            l("LineTotal") = Math.Round(Dbl(l, "Quantity") * Dbl(l, "Price"), 2)
                            l("VatPrcnt") = TaxRate(cn, Str(l, "TaxCode"))
                            l("VatSum") = Math.Round(CDbl(l("LineTotal")) * CDbl(l("VatPrcnt")) / 100, 2)
                            lineSum += CDbl(l("LineTotal"))
                            vat += CDbl(l("VatSum"))
                            Dim r As Integer
                            If l.ContainsKey("LineNum") AndAlso l("LineNum") IsNot Nothing Then
                                r = UpdateRow(cn, LineTable, l, """DocEntry"" = " & entry & " AND ""LineNum"" = " & Int(l, "LineNum"))
                            Else
                                l("DocEntry") = entry : l("LineNum") = nextLine : l("VisOrder") = nextLine : l("ObjType") = Str(Header, "ObjType")
                                l("OpenQty") = l("Quantity") : l("LineStatus") = "O"
                                If Not l.ContainsKey("BaseType") OrElse l("BaseType") Is Nothing Then l("BaseType") = -1
                                nextLine += 1
                                r = Insert(cn, LineTable, l)
                            End If
                            If r <> 0 Then Return r
                        Next
                        Exec(cn, "DELETE FROM " & StandInDb.Q(ExpenseTable) & " WHERE ""DocEntry"" = @p0", entry)
                        Dim docExpenses = ExpenseRows.Where(Function(x) Int(x, "ExpnsCode") > 0).ToList()
                        For i = 0 To docExpenses.Count - 1
                            Dim x = docExpenses(i)
                            x("VatSum") = Math.Round(Dbl(x, "LineTotal") * TaxRate(cn, Str(x, "TaxCode")) / 100, 2)
                            expSum += Dbl(x, "LineTotal")
                            vat += CDbl(x("VatSum"))
                            x("DocEntry") = entry : x("LineNum") = i : x("ObjType") = Str(Header, "ObjType")
                            Dim r = Insert(cn, ExpenseTable, x)
                            If r <> 0 Then Return r
                        Next
                        Header("TotalExpns") = expSum
                        Header("VatSum") = vat
                        Header("DocTotal") = lineSum + expSum + vat
                        Header("UpdateDate") = DateTime.Today
                        Dim rh = UpdateRow(cn, "O" & _kind, Header, """DocEntry"" = " & entry)
                        If rh <> 0 Then Return rh
                        tx.Commit()
                        Return 0
                    End Using
                End Using
            Catch ex As NpgsqlException
                Return _company.Fail(-5099, "O" & _kind & ": " & ex.Message)
            End Try
        End Function

        ' Closes the loaded document and its open lines.
        Public Function Close() As Integer
            If Not _loaded Then Return _company.Fail(-5020, "No document loaded (GetByKey)")
            If DocumentStatus = BoStatus.bost_Close Then Return _company.Fail(-5022, "Document is already closed")
            StandInDb.Execute("UPDATE " & StandInDb.Q("O" & _kind) & " SET ""DocStatus"" = 'C' WHERE ""DocEntry"" = @p0; " &
                              "UPDATE " & StandInDb.Q(LineTable) & " SET ""LineStatus"" = 'C' WHERE ""DocEntry"" = @p0", DocEntry)
            Header("DocStatus") = "C"
            For Each l In LineRows
                l("LineStatus") = "C"
            Next
            Return 0
        End Function

        ' Deletes the loaded draft (drafts only).
        Public Function Remove() As Integer
            If Not _loaded Then Return _company.Fail(-5020, "No document loaded (GetByKey)")
            If _objType <> 112 Then Return _company.Fail(-5023, "Only drafts can be removed")
            StandInDb.Execute("DELETE FROM ""DRF1"" WHERE ""DocEntry"" = @p0; DELETE FROM ""DRF3"" WHERE ""DocEntry"" = @p0; " &
                              "DELETE FROM ""DRF12"" WHERE ""DocEntry"" = @p0; DELETE FROM ""ODRF"" WHERE ""DocEntry"" = @p0", DocEntry)
            _loaded = False
            Return 0
        End Function
#End Region

#Region "Rows"
        Private Function Insert(cn As NpgsqlConnection, table As String, row As Dictionary(Of String, Object)) As Integer
            Dim cols = StandInDb.TableColumns(table)
            Dim bad = row.Keys.FirstOrDefault(Function(k) Not cols.ContainsKey(k))
            If bad IsNot Nothing Then Return _company.Fail(-5030, "Invalid field name '" & bad & "' (" & table & ")")
            Dim names = row.Keys.Where(Function(k) row(k) IsNot Nothing).ToList()
            Exec(cn, "INSERT INTO " & StandInDb.Q(table) & " (" & String.Join(", ", names.Select(Function(n) StandInDb.Q(n))) & ") VALUES (" &
                     String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", names.Select(Function(n) ToColumn(row(n), cols(n))).ToArray())
            Return 0
        End Function

        Private Function UpdateRow(cn As NpgsqlConnection, table As String, row As Dictionary(Of String, Object), where As String) As Integer
            Dim cols = StandInDb.TableColumns(table)
            Dim bad = row.Keys.FirstOrDefault(Function(k) Not cols.ContainsKey(k))
            If bad IsNot Nothing Then Return _company.Fail(-5030, "Invalid field name '" & bad & "' (" & table & ")")
            Dim names = row.Keys.Where(Function(k) Not k.Equals("DocEntry", StringComparison.OrdinalIgnoreCase)).ToList()
            Exec(cn, "UPDATE " & StandInDb.Q(table) & " SET " & String.Join(", ", names.Select(Function(n, i) StandInDb.Q(n) & " = @p" & i)) & " WHERE " & where,
                 names.Select(Function(n) ToColumn(row(n), cols(n))).ToArray())
            Return 0
        End Function

        ' A value (text from the caller included) as the column's type.
        Friend Shared Function ToColumn(v As Object, dataType As String) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If dataType.StartsWith("character") OrElse dataType = "text" Then Return CStr(v)
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If s = "" Then Return DBNull.Value
                Select Case dataType
                    Case "integer", "smallint", "bigint" : Return CInt(Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture))
                    Case "numeric", "double precision", "real" : Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture)
                    Case "date" : Return DateTime.Parse(s, CultureInfo.InvariantCulture).Date
                End Select
                Return s
            End If
            If dataType = "numeric" AndAlso (TypeOf v Is Double OrElse TypeOf v Is Single) Then Return CDec(v)
            If (dataType = "integer" OrElse dataType = "smallint") AndAlso Not TypeOf v Is Integer Then Return CInt(v)
            Return v
        End Function

        Private Shared Function Rows(cn As NpgsqlConnection, sql As String, ParamArray args() As Object) As DataTable
            Using cmd = Command(cn, sql, args), rd = cmd.ExecuteReader()
                Dim dt As New DataTable()
                For i = 0 To rd.FieldCount - 1
                    dt.Columns.Add(rd.GetName(i) & If(dt.Columns.Contains(rd.GetName(i)), "_" & i, ""), rd.GetFieldType(i))
                Next
                Dim values(rd.FieldCount - 1) As Object
                While rd.Read()
                    rd.GetValues(values)
                    dt.Rows.Add(values)
                End While
                Return dt
            End Using
        End Function

        Private Shared Sub Exec(cn As NpgsqlConnection, sql As String, ParamArray args() As Object)
            Using cmd = Command(cn, sql, args)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Command(cn As NpgsqlConnection, sql As String, args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, cn)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Shared Function Str(row As Dictionary(Of String, Object), key As String) As String
            Dim v As Object = Nothing
            If Not row.TryGetValue(key, v) OrElse v Is Nothing Then Return ""
            Return CStr(v)
        End Function

        Friend Shared Function Int(row As Dictionary(Of String, Object), key As String) As Integer
            Dim v As Object = Nothing
            If Not row.TryGetValue(key, v) OrElse v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "") Then Return 0
            Return CInt(v)
        End Function

        Friend Shared Function Dbl(row As Dictionary(Of String, Object), key As String) As Double
            Dim v As Object = Nothing
            If Not row.TryGetValue(key, v) OrElse v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "") Then Return 0
            Return CDbl(v)
        End Function

        Friend Shared Function Dat(row As Dictionary(Of String, Object), key As String) As Date
            Dim v As Object = Nothing
            If Not row.TryGetValue(key, v) OrElse v Is Nothing Then Return Date.MinValue
            Return CDate(v)
        End Function
#End Region

    End Class

    ' A document's rows (its lines or its freight rows): SetCurrentLine picks one, the properties read and set it, Add
    ' appends a new one and makes it current.
    Public MustInherit Class DocumentRows
        Private ReadOnly _rows As List(Of Dictionary(Of String, Object))
        Private ReadOnly _what As String
        Private _current As Integer

        Friend Sub New(rows As List(Of Dictionary(Of String, Object)), table As String, what As String)
            _rows = rows
            _what = what
            UserFields = New UserFields(Function() Row, table)
        End Sub

        Public ReadOnly Property UserFields As UserFields

        Protected ReadOnly Property Row As Dictionary(Of String, Object)
            Get
                Return _rows(_current)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Property TaxCode As String
            Get
                Return Documents.Str(Row, "TaxCode")
            End Get
            Set(v As String)
                Row("TaxCode") = v
            End Set
        End Property

        Public Sub SetCurrentLine(lineNum As Integer)
            If _rows.Count = 0 Then Return
            If lineNum < 0 OrElse lineNum >= _rows.Count Then Throw New ArgumentOutOfRangeException("lineNum", "The document has no " & _what & " " & lineNum)
            _current = lineNum
        End Sub

        Public Sub Add()
            _rows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            _current = _rows.Count - 1
        End Sub
    End Class

    ' A document's lines (a new document starts with one empty line).
    Public Class Document_Lines
        Inherits DocumentRows

        Friend Sub New(doc As Documents)
            MyBase.New(doc.LineRows, doc.LineTable, "line")
        End Sub

        Public ReadOnly Property LineNum As Integer
            Get
                Return Documents.Int(Row, "LineNum")
            End Get
        End Property

        Public Property ItemCode As String
            Get
                Return Documents.Str(Row, "ItemCode")
            End Get
            Set(v As String)
                Row("ItemCode") = v
            End Set
        End Property

        Public Property Quantity As Double
            Get
                Return Documents.Dbl(Row, "Quantity")
            End Get
            Set(v As Double)
                Row("Quantity") = v
            End Set
        End Property

        ' Unit price after discount.
        Public Property Price As Double
            Get
                Return Documents.Dbl(Row, "Price")
            End Get
            Set(v As Double)
                Row("Price") = v
            End Set
        End Property

        Public Property WarehouseCode As String
            Get
                Return Documents.Str(Row, "WhsCode")
            End Get
            Set(v As String)
                Row("WhsCode") = v
            End Set
        End Property

        Public Property ShipToCode As String
            Get
                Return Documents.Str(Row, "ShipToCode")
            End Get
            Set(v As String)
                Row("ShipToCode") = v
            End Set
        End Property

        ' The base line's object type (-1: none), document entry and line number.
        Public Property BaseType As Integer
            Get
                If Not Row.ContainsKey("BaseType") OrElse Row("BaseType") Is Nothing Then Return -1
                Return Documents.Int(Row, "BaseType")
            End Get
            Set(v As Integer)
                Row("BaseType") = v
            End Set
        End Property

        Public Property BaseEntry As Integer
            Get
                Return Documents.Int(Row, "BaseEntry")
            End Get
            Set(v As Integer)
                Row("BaseEntry") = v
            End Set
        End Property

        Public Property BaseLine As Integer
            Get
                Return Documents.Int(Row, "BaseLine")
            End Get
            Set(v As Integer)
                Row("BaseLine") = v
            End Set
        End Property

        Public ReadOnly Property LineStatus As BoStatus
            Get
                Return If(Documents.Str(Row, "LineStatus") = "C", BoStatus.bost_Close, BoStatus.bost_Open)
            End Get
        End Property

        Public ReadOnly Property RemainingOpenQuantity As Double
            Get
                Return Documents.Dbl(Row, "OpenQty")
            End Get
        End Property

        Public ReadOnly Property LineTotal As Double
            Get
                Return Documents.Dbl(Row, "LineTotal")
            End Get
        End Property

    End Class

    ' A document's freight rows (additional expenses), used like its lines.
    Public Class DocumentsAdditionalExpenses
        Inherits DocumentRows

        Friend Sub New(doc As Documents)
            MyBase.New(doc.ExpenseRows, doc.ExpenseTable, "freight row")
        End Sub

        Public Property ExpenseCode As Integer
            Get
                Return Documents.Int(Row, "ExpnsCode")
            End Get
            Set(v As Integer)
                Row("ExpnsCode") = v
            End Set
        End Property

        Public Property LineTotal As Double
            Get
                Return Documents.Dbl(Row, "LineTotal")
            End Get
            Set(v As Double)
                Row("LineTotal") = v
            End Set
        End Property

        Public ReadOnly Property TaxSum As Double
            Get
                Return Documents.Dbl(Row, "VatSum")
            End Get
        End Property
    End Class

    ' The user fields (columns "U_…") of a document's header, current line or current freight row.
    Public Class UserFields
        Friend Sub New(row As Func(Of Dictionary(Of String, Object)), table As String)
            Fields = New DocumentFields(row, table)
        End Sub

        Public ReadOnly Property Fields As DocumentFields
    End Class

    Public Class DocumentFields
        Private ReadOnly _row As Func(Of Dictionary(Of String, Object))
        Private ReadOnly _table As String

        Friend Sub New(row As Func(Of Dictionary(Of String, Object)), table As String)
            _row = row
            _table = table
        End Sub

        Private Function Names() As List(Of String)
            Return StandInDb.TableColumns(_table).Keys.Where(Function(k) k.StartsWith("U_")).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Names().Count
            End Get
        End Property

        ' By position or by name ("U_…"); a name that is no user field of the table throws.
        Default Public ReadOnly Property Item(index As Object) As DocumentField
            Get
                Dim all = Names()
                Dim name As String
                If TypeOf index Is String Then
                    name = all.FirstOrDefault(Function(n) n.Equals(CStr(index), StringComparison.OrdinalIgnoreCase))
                    If name Is Nothing Then Throw New ArgumentException("Invalid field name '" & CStr(index) & "' (" & _table & ")")
                Else
                    name = all(CInt(index))
                End If
                Return New DocumentField(_row, name, StandInDb.TableColumns(_table)(name))
            End Get
        End Property
    End Class

    Public Class DocumentField
        Private ReadOnly _row As Func(Of Dictionary(Of String, Object))
        Private ReadOnly _type As String

        Friend Sub New(row As Func(Of Dictionary(Of String, Object)), name As String, dataType As String)
            _row = row
            Me.Name = name
            _type = dataType
        End Sub

        Public ReadOnly Property Name As String

        ' Unset reads as "" (text), 0 (numbers) or 1899-12-30 (dates).
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                _row().TryGetValue(Name, v)
                If v Is Nothing Then
                    If _type = "date" Then Return New DateTime(1899, 12, 30)
                    If _type = "integer" Then Return 0
                    If _type = "numeric" Then Return 0.0R
                    Return ""
                End If
                If TypeOf v Is Decimal Then Return CDbl(v)
                Return v
            End Get
            Set(v As Object)
                _row()(Name) = v
            End Set
        End Property
    End Class

End Namespace
