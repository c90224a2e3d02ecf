' Stand-in for the ERP's service layer (the ERP server's HTTP API): listens on this machine (http, localhost or
' 127.0.0.1 only) at a base URI, logs a user in against the company database's users (POST <base>Login with
' CompanyDB, UserName, Password; the session comes back as the cookie B1SESSION) and adds the documents posted to
' an entity set (POST <base>Orders, Invoices, Drafts, …) through the DI stand-in's Documents. It answers with the
' created document's DocEntry and DocNum, or with the service layer's error JSON
' {"error":{"code":…,"message":{"lang":"en-us","value":"…"}}}. Nothing else. Started and stopped by the typed
' command `servicelayer <uri>` / `servicelayer stop`; it serves the company database the client is connected to.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports SAPbobsCOM

Namespace ServiceLayerStandIn

    Friend NotInheritable Class ServiceLayer
        Private Shared listener As HttpListener
        Private Shared basePath As String
        ''' <summary>Session id -> user code of the logged-in users.</summary>
        Private Shared ReadOnly Sessions As New Dictionary(Of String, String)

        ''' <summary>A failed request: the HTTP status and the service layer's error code and text.</summary>
        Private Class SlError
            Inherits Exception
            Public ReadOnly Status As Integer
            Public ReadOnly Code As Integer
            Public Sub New(status As Integer, code As Integer, text As String)
                MyBase.New(text)
                Me.Status = status
                Me.Code = code
            End Sub
        End Class

        ''' <summary>The typed command: `servicelayer <uri>` starts listening (again), `servicelayer stop` stops.</summary>
        Friend Shared Sub Command(args As List(Of String))
            If args.Count = 0 Then
                Console.WriteLine(If(listener Is Nothing, "service layer: stopped", "service layer: listening at " & listener.Prefixes.First()))
            ElseIf args(0).Equals("stop", StringComparison.OrdinalIgnoreCase) Then
                StopListening()
                Console.WriteLine("service layer: stopped")
            Else
                Start(args(0))
                Console.WriteLine("service layer: listening at " & listener.Prefixes.First() & " (company database " & New Npgsql.NpgsqlConnectionStringBuilder(StandInDb.ConnectionString).Database & ")")
            End If
        End Sub

        Friend Shared Sub Start(uri As String)
            Dim u As New Uri(If(uri.EndsWith("/"), uri, uri & "/"))
            If u.Scheme <> "http" OrElse Not (u.Host = "localhost" OrElse u.Host = "127.0.0.1") Then
                Throw New ArgumentException("the service layer stand-in listens only at http://localhost:<port>/… or http://127.0.0.1:<port>/…")
            End If
            StopListening()
            Dim l As New HttpListener()
            l.Prefixes.Add(u.GetLeftPart(UriPartial.Path))
            l.Start()
            listener = l
            basePath = u.AbsolutePath
            Dim t As New Thread(Sub() Serve(l)) With {.IsBackground = True, .Name = "service layer stand-in"}
            t.Start()
        End Sub

        Friend Shared Sub StopListening()
            If listener Is Nothing Then Return
            listener.Close()
            listener = Nothing
            SyncLock Sessions
                Sessions.Clear()
            End SyncLock
        End Sub

        Private Shared Sub Serve(l As HttpListener)
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = l.GetContext()
                Catch ex As Exception
                    Exit Do   ' stopped
                End Try
                Dim status As Integer, answer As JObject
                Dim entity = ctx.Request.Url.AbsolutePath.Substring(Math.Min(basePath.Length, ctx.Request.Url.AbsolutePath.Length))
                Try
                    Dim body As String
                    Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                        body = r.ReadToEnd()
                    End Using
                    If ctx.Request.HttpMethod <> "POST" Then Throw New SlError(405, -1, "Only POST is served here")
                    Dim json As JObject
                    Try
                        json = JObject.Parse(body)
                    Catch ex As Exception
                        Throw New SlError(400, -1000, "The request body is not a JSON object: " & ex.Message)
                    End Try
                    If entity = "Login" Then
                        status = 200
                        answer = Login(json, ctx.Response)
                    Else
                        Dim kind As BoObjectTypes
                        If Not [Enum].TryParse("o" & entity, kind) OrElse Not Documents.Kinds.ContainsKey(CInt(kind)) Then
                            Throw New SlError(404, -1, "Unknown entity set '" & entity & "'")
                        End If
                        Dim cookie = ctx.Request.Cookies("B1SESSION")
                        SyncLock Sessions
                            If cookie Is Nothing OrElse Not Sessions.ContainsKey(cookie.Value) Then Throw New SlError(401, 301, "Invalid session or session already timeout.")
                        End SyncLock
                        status = 201
                        answer = AddDocument(kind, entity, json)
                    End If
                Catch ex As SlError
                    status = ex.Status
                    answer = ErrorJson(ex.Code, ex.Message)
                Catch ex As Exception
                    status = 500
                    answer = ErrorJson(-1, ex.Message)
                End Try
                Console.WriteLine("[service layer] " & ctx.Request.HttpMethod & " " & entity & ": " & status & " " & answer.ToString(Newtonsoft.Json.Formatting.None))
                Try
                    Dim bytes = Encoding.UTF8.GetBytes(answer.ToString())
                    ctx.Response.StatusCode = status
                    ctx.Response.ContentType = "application/json;odata=minimalmetadata;charset=utf-8"
                    ctx.Response.ContentLength64 = bytes.Length
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    ctx.Response.Close()
                Catch ex As Exception
                    ' the caller went away
                End Try
            Loop
        End Sub

        Private Shared Function ErrorJson(code As Integer, text As String) As JObject
            Return New JObject From {{"error", New JObject From {{"code", code}, {"message", New JObject From {{"lang", "en-us"}, {"value", text}}}}}}
        End Function

        ' The company database must be the one served; the user and password must be a row of OUSR.
        Private Shared Function Login(json As JObject, response As HttpListenerResponse) As JObject
            Dim companyDb = CStr(json("CompanyDB")), user = CStr(json("UserName")), password = CStr(json("Password"))
            Dim served = New Npgsql.NpgsqlConnectionStringBuilder(StandInDb.ConnectionString).Database
            If Not String.Equals(companyDb, served, StringComparison.OrdinalIgnoreCase) Then
                Throw New SlError(401, -304, "Login failed: company database '" & companyDb & "' is not served here")
            End If
            If StandInDb.Query("SELECT 1 FROM ""OUSR"" WHERE ""USER_CODE"" = @p0 AND ""PASSWORD"" = @p1", user, password).Rows.Count = 0 Then
                Throw New SlError(401, -304, "Login failed: wrong user name or password")
            End If
            Dim id = Guid.NewGuid().ToString()
            SyncLock Sessions
                Sessions(id) = user
            End SyncLock
            response.AppendCookie(New Cookie("B1SESSION", id, "/"))
            Return New JObject From {{"SessionId", id}, {"SessionTimeout", 30}}
        End Function

        ' Sets the posted properties on a new document (lines in DocumentLines, freight in
        ' DocumentAdditionalExpenses) and adds it; a DI failure becomes the answer's error.
        Private Shared Function AddDocument(kind As BoObjectTypes, entity As String, json As JObject) As JObject
            Dim company = SAPbobsCOM.Company.StandInConnect()
            Dim doc As Documents = company.GetBusinessObject(kind)
            For Each p In json.Properties()
                Select Case p.Name
                    Case "DocumentLines"
                        For i = 0 To p.Value.Count - 1
                            If i > 0 Then doc.Lines.Add()
                            For Each lp In CType(p.Value(i), JObject).Properties()
                                SetProperty(doc.Lines, lp, entity & ".DocumentLines")
                            Next
                        Next
                    Case "DocumentAdditionalExpenses"
                        For i = 0 To p.Value.Count - 1
                            If i > 0 Then doc.Expenses.Add()
                            For Each xp In CType(p.Value(i), JObject).Properties()
                                SetProperty(doc.Expenses, xp, entity & ".DocumentAdditionalExpenses")
                            Next
                        Next
                    Case Else
                        SetProperty(doc, p, entity)
                End Select
            Next
            If doc.Add() <> 0 Then Throw New SlError(400, company.GetLastErrorCode(), company.GetLastErrorDescription())
            Dim created As Documents = company.GetBusinessObject(kind)
            created.GetByKey(CInt(company.GetNewObjectKey()))
            Return New JObject From {{"DocEntry", created.DocEntry}, {"DocNum", created.DocNum}, {"CardCode", created.CardCode}, {"DocTotal", created.DocTotal}}
        End Function

        ' A property of the DI object by its name ("U_…": a user field), the JSON value converted to its type
        ' (enumerations by name or number).
        Private Shared Sub SetProperty(target As Object, p As JProperty, entity As String)
            Try
                If p.Name.StartsWith("U_") Then
                    target.UserFields.Fields.Item(p.Name).Value = CType(p.Value, JValue).Value
                    Return
                End If
                Dim prop = target.GetType().GetProperty(p.Name)
                If prop Is Nothing OrElse Not prop.CanWrite Then Throw New SlError(400, -1000, "Property '" & p.Name & "' of '" & entity & "' is invalid")
                Dim t = prop.PropertyType
                Dim v As Object
                If t.IsEnum Then
                    v = If(p.Value.Type = JTokenType.Integer, [Enum].ToObject(t, CInt(p.Value)), [Enum].Parse(t, CStr(p.Value)))
                Else
                    v = p.Value.ToObject(t)
                End If
                prop.SetValue(target, v)
            Catch ex As SlError
                Throw
            Catch ex As Exception
                Dim inner = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Throw New SlError(400, -1000, "Value of property '" & p.Name & "' of '" & entity & "' is invalid: " & inner.Message)
            End Try
        End Sub

    End Class

End Namespace
