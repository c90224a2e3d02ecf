' Creates the target documents of the document wizard from its base documents (service-layer mode): the same run as
' the standard mode (DocGenWizard.Create: planned by DocGenDocumentBuilder, base documents closed and drafts deleted
' through the DI API), but each document is added through the ERP's service layer (AvataxSettings.ServiceLayer*):
' log in, then POST the document to its entity set.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Valrabex.AvataxLogic.Models

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenWizardServiceLayer
        Private client As HttpClient
        Private data As DocGenProcessModelServiceLayer
        ''' <summary>The standard run's model of each of data.BaseDocs.</summary>
        Private ReadOnly rows As New Dictionary(Of DocGenBaseDocModel, DocGenBaseDocModelServiceLayer)

        ''' <summary>
        ''' Records the outcome on each of data.BaseDocs as the standard run does; a failed login gives every row the
        ''' service layer's message. The grid rows (data.dt) show each result as its document is posted.
        ''' </summary>
        Public Function Process(target As DocGenTargetModel, data As DocGenProcessModelServiceLayer) As Task
            Return Task.Run(Sub() Run(target, data))
        End Function

        Private Sub Run(target As DocGenTargetModel, data As DocGenProcessModelServiceLayer)
            Me.data = data
            Dim options As DocGenProcessModel = data
            For Each b In data.BaseDocs
                Dim kind As SAPbobsCOM.BoObjectTypes
                If Not [Enum].TryParse(If(b.DocType, ""), kind) Then
                    b.ProcessMessage = "Unknown base document type '" & b.DocType & "'"
                    Continue For
                End If
                Dim m As New DocGenBaseDocModel With {.Row = b.Row, .BaseDocEntry = b.BaseDocEntry, .DocType = kind}
                options.BaseDocs.Add(m)
                rows(m) = b
            Next

            Dim message = ""
            Try
                client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {
                    .BaseAddress = New Uri(AvataxSettings.ServiceLayerURI.TrimEnd("/"c) & "/")}
                If Send("Login", New JObject From {{"CompanyDB", Globals.SBOCompany.CompanyDB}, {"UserName", AvataxSettings.ServiceLayerUserName},
                                                   {"Password", AvataxSettings.ServiceLayerPassword}}, Nothing, message) Then
                    DocGenWizard.Create(target, options, AddressOf Post)
                End If
            Catch ex As UriFormatException
                message = "The service layer URI '" & AvataxSettings.ServiceLayerURI & "' is not valid"
            Finally
                If client IsNot Nothing Then client.Dispose()
            End Try
            If message <> "" Then
                For Each m In options.BaseDocs
                    m.ProcessMessage = message
                Next
                DocGenWizard.Status(options, message)
            End If

            For Each kv In rows
                kv.Value.ProcessSucceed = kv.Key.ProcessSucceed
                kv.Value.ProcessMessage = kv.Key.ProcessMessage
                kv.Value.ProcessPostMessage = kv.Key.ProcessPostMessage
                kv.Value.TargetDocEntry = kv.Key.TargetDocEntry
                kv.Value.TargetDocNo = kv.Key.TargetDocNo
            Next
        End Sub

        ' Adds one planned document through the service layer (a DocGenWizard.DocumentAdder) and shows the result
        ' in its grid rows.
        Private Function Post(d As DocGenTargetDocument, ByRef docEntry As Integer, ByRef docNum As Integer, ByRef message As String) As Boolean
            Dim answer As JObject = Nothing
            Dim ok = Send(If(d.IsDraft, "Drafts", d.ObjectType.ToString().Substring(1)), ToJson(d), answer, message)
            If ok Then
                docEntry = CInt(answer("DocEntry"))
                docNum = CInt(answer("DocNum"))
            End If
            Try
                For Each s In d.Sources
                    Dim row = rows(s).Row
                    data.dt.SetValue("Result", row, If(ok, "Success", "Failed"))
                    data.dt.SetValue("Created", row, docEntry)
                    data.dt.SetValue("TargetDocNo", row, docNum)
                    data.dt.SetValue("Message", row, If(ok, "Posted to the service layer", message))
                Next
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "DocGenWizardServiceLayer.Post", False)
            End Try
            Return ok
        End Function

        ' The document as the service layer takes it: the DI object's property names, dates as yyyy-MM-dd.
        Private Shared Function ToJson(d As DocGenTargetDocument) As JObject
            Dim j As New JObject From {{"CardCode", d.CardCode}, {"DocDate", IsoDate(d.DocDate)}, {"TaxDate", IsoDate(d.TaxDate)}, {"DocDueDate", IsoDate(d.DocDueDate)}}
            If d.IsDraft Then j("DocObjectCode") = d.ObjectType.ToString()
            If d.NumAtCard <> "" Then j("NumAtCard") = d.NumAtCard
            If d.ShipToCode <> "" Then j("ShipToCode") = d.ShipToCode
            If d.DocCurrency <> "" Then j("DocCurrency") = d.DocCurrency
            If d.Series > 0 Then j("Series") = d.Series
            If d.Comments <> "" Then j("Comments") = d.Comments
            If d.ReserveInvoice Then j("ReserveInvoice") = "tYES"
            For Each kv In d.UserFields
                j(kv.Key) = If(TypeOf kv.Value Is Date, IsoDate(kv.Value), JToken.FromObject(kv.Value))
            Next
            Dim lines As New JArray
            For Each l In d.Lines
                Dim jl As New JObject From {{"ItemCode", l.ItemCode}, {"Quantity", l.Quantity}, {"Price", l.Price}}
                If l.TaxCode <> "" Then jl("TaxCode") = l.TaxCode
                If l.WarehouseCode <> "" Then jl("WarehouseCode") = l.WarehouseCode
                If l.BaseType > 0 Then
                    jl("BaseType") = l.BaseType
                    jl("BaseEntry") = l.BaseEntry
                    jl("BaseLine") = l.BaseLine
                End If
                lines.Add(jl)
            Next
            j("DocumentLines") = lines
            If d.Expenses.Count > 0 Then
                Dim expenses As New JArray
                For Each x In d.Expenses
                    Dim jx As New JObject From {{"ExpenseCode", x.ExpenseCode}, {"LineTotal", x.LineTotal}}
                    If x.TaxCode <> "" Then jx("TaxCode") = x.TaxCode
                    expenses.Add(jx)
                Next
                j("DocumentAdditionalExpenses") = expenses
            End If
            Return j
        End Function

        Private Shared Function IsoDate(d As Date) As String
            Return d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' POSTs the JSON to the path under the service layer's URI: True with the answer, else False with the service
        ' layer's error (code and text) or why it could not be reached.
        Private Function Send(path As String, body As JObject, ByRef answer As JObject, ByRef message As String) As Boolean
            Try
                Using content As New StringContent(body.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json"),
                      response = client.PostAsync(path, content).Result
                    Dim text = response.Content.ReadAsStringAsync().Result
                    Dim json As JObject = Nothing
                    Try
                        json = JObject.Parse(text)
                    Catch ex As Exception
                    End Try
                    If response.IsSuccessStatusCode AndAlso json IsNot Nothing Then
                        answer = json
                        Return True
                    End If
                    Dim err = If(json Is Nothing, Nothing, json("error"))
                    message = If(err IsNot Nothing, CStr(err("code")) & " " & CStr(err("message")("value")), CInt(response.StatusCode) & " " & response.ReasonPhrase)
                    Return False
                End Using
            Catch ex As Exception
                message = "The service layer at " & client.BaseAddress.ToString() & " cannot be reached: " & ex.GetBaseException().Message
                Return False
            End Try
        End Function

    End Class

End Namespace
