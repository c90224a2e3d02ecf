' Client stand-in (UI API): the client's own forms (defined in stubs/client-forms.xml, copied beside SboClient.dll),
' the client's business objects (object type -> table and key, for choose-from-lists and link arrows), and the
' save of a form's records when "1" is pressed (UDO forms of the add-on and client forms).
'
' Adding a client form: put a <form> into stubs/client-forms.xml in the shape FormXml.vb describes, with
' FormType (e.g. "139"), ObjectType (e.g. "17"), KeyField (e.g. "DocEntry") and its DB data sources: the first
' is the header table, every other one whose table has the KeyField column holds its lines. `open <type> <key>`
' queries each of them by KeyField = key and loads the matrices bound to them; `open <type>` starts an empty
' record in Add mode. "1" saves them with SaveRecords unless ClientForms.Savers holds a saver for the form type.
Imports System.IO
Imports System.Globalization
Imports System.Xml
Imports Npgsql

Namespace SAPbouiCOM

    Friend NotInheritable Class ClientForms

        ''' <summary>Client object type -> {table, key field} (choose-from-list rows, link arrows). A UDO code
        ''' not listed here is looked up in OUDO ("@table", Code).</summary>
        Friend Shared ReadOnly ObjectTables As New Dictionary(Of String, String()) From {
            {"1", {"OACT", "AcctCode"}}, {"2", {"OCRD", "CardCode"}}, {"4", {"OITM", "ItemCode"}},
            {"64", {"OWHS", "WhsCode"}}, {"128", {"OSTC", "Code"}},
            {"13", {"OINV", "DocEntry"}}, {"14", {"ORIN", "DocEntry"}}, {"15", {"ODLN", "DocEntry"}},
            {"16", {"ORDN", "DocEntry"}}, {"17", {"ORDR", "DocEntry"}}, {"23", {"OQUT", "DocEntry"}},
            {"203", {"ODPI", "DocEntry"}}}

        ''' <summary>Savers by form type: (form, adding) -> the saved record's key; a saver throws to refuse.
        ''' Forms without one use the UDO save (ObjectType is a UDO code) or SaveRecords (KeyField set).</summary>
        Friend Shared ReadOnly Savers As New Dictionary(Of String, Func(Of Form, Boolean, String))

        Private Shared defs As Dictionary(Of String, XmlElement)
        Private Shared counter As Integer

        ''' <summary>The client forms of client-forms.xml by form type (read once).</summary>
        Friend Shared Function Definitions() As Dictionary(Of String, XmlElement)
            If defs Is Nothing Then
                Dim d As New Dictionary(Of String, XmlElement)
                Dim file = Path.Combine(Path.GetDirectoryName(GetType(ClientForms).Assembly.Location), "client-forms.xml")
                If IO.File.Exists(file) Then
                    Dim doc As New XmlDocument()
                    doc.Load(file)
                    For Each f As XmlElement In doc.SelectNodes("/Application/forms/action/form")
                        d(If(f.HasAttribute("FormType"), f.GetAttribute("FormType"), f.GetAttribute("uid"))) = f
                    Next
                End If
                defs = d
            End If
            Return defs
        End Function

        ''' <summary>{table, key field} of a client object type or UDO code; Nothing when unknown.</summary>
        Friend Shared Function ObjectTable(objectType As String) As String()
            Dim t As String() = Nothing
            If ObjectTables.TryGetValue(objectType, t) Then Return t
            Dim u = Udo(objectType)
            If u Is Nothing Then Return Nothing
            Return {"@" & u.Item1, u.Item2}
        End Function

        ''' <summary>A UDO's main table (without "@"), key field and child tables; Nothing when the code is no UDO.</summary>
        Friend Shared Function Udo(code As String) As Tuple(Of String, String, List(Of String))
            If String.IsNullOrEmpty(code) Then Return Nothing
            Dim t = SAPbobsCOM.StandInDb.Query("SELECT ""TableName"", ""ObjectType"" FROM ""OUDO"" WHERE ""Code"" = @p0", code)
            If t.Rows.Count = 0 Then Return Nothing
            Dim children = SAPbobsCOM.StandInDb.Query("SELECT ""TableName"" FROM ""UDO1"" WHERE ""Code"" = @p0 ORDER BY ""SonNum""", code).Rows.
                Cast(Of System.Data.DataRow)().Select(Function(r) "@" & CStr(r(0))).ToList()
            Dim key = If(CInt(t.Rows(0)(1)) = CInt(SAPbobsCOM.BoUDOObjType.boud_MasterData), "Code", "DocEntry")
            Return Tuple.Create(CStr(t.Rows(0)(0)), key, children)
        End Function

        ''' <summary>Opens a client form: et_FORM_LOAD before (may cancel), the form, et_FORM_LOAD after; with a
        ''' key its records are loaded (et_FORM_DATA_LOAD before/after) in OK mode, else an empty record in Add mode.</summary>
        Friend Shared Function Open(app As Application, formType As String, key As String) As Form
            Dim def As XmlElement = Nothing
            If Not Definitions().TryGetValue(formType, def) Then Throw New ArgumentException("no client form " & formType & " in client-forms.xml")
            If Not String.IsNullOrEmpty(key) Then
                Dim keyField = def.GetAttribute("KeyField")
                Dim header = CType(def.SelectSingleNode("datasources/dbdatasources//datasource"), XmlElement)
                If keyField = "" OrElse header Is Nothing Then Throw New ArgumentException("client form " & formType & " has no KeyField and DB data source to load a record by")
                Dim table = header.GetAttribute("tablename")
                If SAPbobsCOM.StandInDb.Query("SELECT 1 FROM " & Q(table) & " WHERE CAST(" & Q(keyField) & " AS TEXT) = @p0", key).Rows.Count = 0 Then
                    Throw New ArgumentException(table & " has no record " & keyField & " = " & key)
                End If
            End If
            counter += 1
            Dim f = FormXml.Build(app, def, "F_" & counter)
            ClientDocuments.Built(f)
            If Not app.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_LOAD, True)) Then
                app.Forms.Discard(f)
                Return Nothing
            End If
            If String.IsNullOrEmpty(key) Then
                Dim header = f.DataSources.DBDataSources.All.FirstOrDefault()
                If header IsNot Nothing AndAlso header.Size = 0 Then header.InsertRecord(0)
                If Not def.HasAttribute("mode") Then f.Mode = BoFormMode.fm_ADD_MODE
                If formType.StartsWith("-") Then f.Mode = f.DocumentForm().Mode
                LoadMatrices(f)
                app.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_LOAD, False))
                Return f
            End If
            app.RaiseItemEvent(f.NewEvent(BoEventTypes.et_FORM_LOAD, False))
            If app.RaiseFormDataEvent(DataInfo(f, BoEventTypes.et_FORM_DATA_LOAD, True, key, False)) Then
                LoadRecord(f, key)
                f.Mode = BoFormMode.fm_OK_MODE
                app.RaiseFormDataEvent(DataInfo(f, BoEventTypes.et_FORM_DATA_LOAD, False, key, True))
            End If
            Return f
        End Function

        ''' <summary>Queries every DB data source whose table has the form's key field by KeyField = key.</summary>
        Friend Shared Sub LoadRecord(f As Form, key As String)
            If f.KeyField = "" Then Throw New ArgumentException("form " & f.TypeEx & " has no KeyField to load a record by")
            Dim first = True
            For Each ds In f.DataSources.DBDataSources.All
                If Not SAPbobsCOM.StandInDb.TableColumns(ds.TableName).ContainsKey(f.KeyField) Then Continue For
                Dim conds As New Conditions()
                Dim c = conds.Add()
                c.Alias = f.KeyField
                c.CondVal = key
                ds.Query(conds)
                If first AndAlso ds.Size = 0 Then Throw New ArgumentException(ds.TableName & " has no record " & f.KeyField & " = " & key)
                first = False
            Next
            LoadMatrices(f)
        End Sub

        Friend Shared Sub LoadMatrices(f As Form)
            For Each it In f.Items.All.Where(Function(x) x.Type = BoFormItemTypes.it_MATRIX)
                CType(it.Specific, Matrix).LoadFromDataSource()
            Next
        End Sub

        Friend Shared Function DataInfo(f As Form, t As BoEventTypes, before As Boolean, key As String, success As Boolean) As BusinessObjectInfo
            Return New BusinessObjectInfo With {.EventType = t, .FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .Type = f.ObjectType,
                                                .ObjectKey = If(key, ""), .BeforeAction = before, .ActionSuccess = success}
        End Function

        ''' <summary>Writes the form's records to the company database; returns the record's key (the ObjectKey of
        ''' the form-data events: the key value as text). Throws when the save is refused.</summary>
        Friend Shared Function Save(f As Form, adding As Boolean) As String
            Dim saver As Func(Of Form, Boolean, String) = Nothing
            If Savers.TryGetValue(f.TypeEx, saver) Then Return saver(f, adding)
            Dim u = Udo(f.ObjectType)
            If u IsNot Nothing Then Return SaveRecords(f, "@" & u.Item1, u.Item2, u.Item3, adding, f.ObjectType)
            If f.KeyField <> "" AndAlso f.DataSources.DBDataSources.Count > 0 Then
                Dim tables = f.DataSources.DBDataSources.All.Select(Function(d) d.TableName).ToList()
                Return SaveRecords(f, tables(0), f.KeyField, tables.Skip(1).ToList(), adding, "")
            End If
            Throw New NotImplementedException("ClientForms.Save: form " & f.TypeEx & " (object " & f.ObjectType & ") has no saver")
        End Function

        ''' <summary>In one transaction: the header table's record (the data source's record at Offset) is
        ''' inserted (adding: an empty integer key gets MAX+1; an existing key is refused) or updated (a missing
        ''' one is refused); each child table with a data source on the form has its lines of the key replaced by
        ''' the data source's records (key, LineId/LineNum/VisOrder and Object filled where empty).</summary>
        Friend Shared Function SaveRecords(f As Form, header As String, keyField As String, children As List(Of String), adding As Boolean, objectCode As String) As String
            Dim hd = f.DataSources.DBDataSources.Item(header)
            If hd.Size = 0 Then Throw New InvalidOperationException(header & ": no record to save")
            Dim rec = hd.Offset
            Dim cols = SAPbobsCOM.StandInDb.TableColumns(header)
            Dim key = hd.GetValue(keyField, rec).Trim()
            Using cn As New NpgsqlConnection(SAPbobsCOM.StandInDb.ConnectionString)
                cn.Open()
                Using tx = cn.BeginTransaction()
                    If adding AndAlso key = "" Then
                        If Not IsNumber(cols(keyField)) Then Throw New InvalidOperationException(header & ": " & keyField & " is missing")
                        key = CStr(Scalar(cn, "SELECT COALESCE(MAX(" & Q(keyField) & "), 0) + 1 FROM " & Q(header)))
                        hd.SetValue(keyField, rec, key)
                        If cols.ContainsKey("DocNum") AndAlso hd.GetValue("DocNum", rec).Trim() = "" Then hd.SetValue("DocNum", rec, key)
                    End If
                    Dim keyValue = ToColumn(key, cols(keyField))
                    Dim exists = Scalar(cn, "SELECT COUNT(*) FROM " & Q(header) & " WHERE " & Q(keyField) & " = @p0", keyValue) > 0
                    If adding AndAlso exists Then Throw New InvalidOperationException(header & ": a record with " & keyField & " '" & key & "' already exists")
                    If Not adding AndAlso Not exists Then Throw New InvalidOperationException(header & ": no record with " & keyField & " '" & key & "'")
                    Dim values = Record(hd, rec, cols)
                    If objectCode <> "" AndAlso cols.ContainsKey("Object") AndAlso Blank(values("Object")) Then values("Object") = objectCode
                    If adding Then
                        If cols.ContainsKey("CreateDate") AndAlso Blank(values("CreateDate")) Then values("CreateDate") = Date.Today
                        If cols.ContainsKey("UserSign") AndAlso Blank(values("UserSign")) Then values("UserSign") = SAPbobsCOM.StandInDb.CurrentUserId()
                        Insert(cn, header, values)
                    Else
                        If cols.ContainsKey("UpdateDate") Then values("UpdateDate") = Date.Today
                        values.Remove(keyField)
                        Dim names = values.Keys.ToList()
                        Dim args = names.Select(Function(n) values(n)).ToList()
                        args.Add(keyValue)
                        Run(cn, "UPDATE " & Q(header) & " SET " & String.Join(", ", names.Select(Function(n, i) Q(n) & " = @p" & i)) &
                                " WHERE " & Q(keyField) & " = @p" & names.Count, args.ToArray())
                    End If
                    For Each child In children
                        If Not f.DataSources.DBDataSources.All.Any(Function(d) d.TableName = child) Then Continue For
                        Dim ds = f.DataSources.DBDataSources.Item(child)
                        Dim ccols = SAPbobsCOM.StandInDb.TableColumns(child)
                        If Not ccols.ContainsKey(keyField) Then Continue For
                        Run(cn, "DELETE FROM " & Q(child) & " WHERE " & Q(keyField) & " = @p0", ToColumn(key, ccols(keyField)))
                        For r = 0 To ds.Size - 1
                            Dim line = Record(ds, r, ccols)
                            line(keyField) = ToColumn(key, ccols(keyField))
                            If ccols.ContainsKey("LineId") AndAlso Blank(line("LineId")) Then line("LineId") = r + 1
                            If ccols.ContainsKey("LineNum") AndAlso Blank(line("LineNum")) Then line("LineNum") = r
                            If ccols.ContainsKey("VisOrder") AndAlso Blank(line("VisOrder")) Then line("VisOrder") = r
                            If objectCode <> "" AndAlso ccols.ContainsKey("Object") AndAlso Blank(line("Object")) Then line("Object") = objectCode
                            Insert(cn, child, line)
                        Next
                    Next
                    tx.Commit()
                End Using
            End Using
            Return key
        End Function

        ''' <summary>A data source record's fields that are columns of the table, as the columns' types.</summary>
        Private Shared Function Record(ds As DBDataSource, rec As Integer, cols As Dictionary(Of String, String)) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each c As System.Data.DataColumn In ds.Table.Columns
                If cols.ContainsKey(c.ColumnName) Then values(c.ColumnName) = ToColumn(ds.GetValue(c.ColumnName, rec), cols(c.ColumnName))
            Next
            Return values
        End Function

        Private Shared Sub Insert(cn As NpgsqlConnection, table As String, values As Dictionary(Of String, Object))
            Dim names = values.Keys.ToList()
            Run(cn, "INSERT INTO " & Q(table) & " (" & String.Join(", ", names.Select(AddressOf Q)) & ") VALUES (" &
                    String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", names.Select(Function(n) values(n)).ToArray())
        End Sub

        Private Shared Sub Run(cn As NpgsqlConnection, sql As String, ParamArray args() As Object)
            Using cmd As New NpgsqlCommand(sql, cn)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Scalar(cn As NpgsqlConnection, sql As String, ParamArray args() As Object) As Long
            Using cmd As New NpgsqlCommand(sql, cn)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
                Next
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Function

        Private Shared Function Q(name As String) As String
            Return SAPbobsCOM.StandInDb.Q(name)
        End Function

        Private Shared Function Blank(v As Object) As Boolean
            Return v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "")
        End Function

        Private Shared Function IsNumber(dataType As String) As Boolean
            Return dataType = "integer" OrElse dataType = "smallint" OrElse dataType = "bigint"
        End Function

        ''' <summary>A data source's text as the column's type ("" is NULL for columns that are not text).</summary>
        Friend Shared Function ToColumn(text As String, dataType As String) As Object
            If dataType.StartsWith("character") OrElse dataType = "text" Then Return If(text, "")
            Dim s = If(text, "").Trim()
            If s = "" Then Return DBNull.Value
            Select Case dataType
                Case "integer", "smallint", "bigint" : Return CLng(Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture))
                Case "numeric", "double precision", "real" : Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture)
                Case "date"
                    Dim d As Date
                    If Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    Return Date.Parse(s, CultureInfo.InvariantCulture).Date
                Case Else : Return s
            End Select
        End Function
    End Class

End Namespace
