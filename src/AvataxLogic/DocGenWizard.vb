' Creates the target documents of the document wizard from its base documents (standard mode): plans them with
' DocGenDocumentBuilder and adds them through the DI API, then closes the base documents and deletes the base
' drafts as the options say.
Imports Valrabex.AvataxLogic.Models

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenWizard

        ''' <summary>
        ''' Records the outcome on each of data.BaseDocs: ProcessSucceed with TargetDocEntry and TargetDocNo (and
        ''' in ProcessPostMessage what failed after the document was added), else ProcessMessage. The wizard's Stop
        ''' (its "flag" set to 1) leaves the documents not yet added.
        ''' </summary>
        Public Sub Process(target As DocGenTargetModel, data As DocGenProcessModel)
            Create(target, data, AddressOf AddDocument)
        End Sub

        ''' <summary>Adds one planned document: True with its DocEntry and DocNum, else False with the reason.</summary>
        Friend Delegate Function DocumentAdder(d As DocGenTargetDocument, ByRef docEntry As Integer, ByRef docNum As Integer, ByRef message As String) As Boolean

        ''' <summary>The run, adding each planned document with <paramref name="add"/> (the DI API here, the service
        ''' layer in DocGenWizardServiceLayer); what follows the add goes through the DI API either way.</summary>
        Friend Shared Sub Create(target As DocGenTargetModel, data As DocGenProcessModel, add As DocumentAdder)
            Status(data, "Reading the base documents...")
            Dim docs = DocGenDocumentBuilder.Build(target, data, data.BaseDocs)
            For i = 0 To docs.Count - 1
                Dim d = docs(i)
                If StopRequested() Then
                    For Each s In docs.Skip(i).SelectMany(Function(x) x.Sources)
                        s.ProcessMessage = "Stopped by the user"
                    Next
                    Exit For
                End If
                Status(data, "Creating document " & (i + 1) & " of " & docs.Count & "...")
                Dim docEntry As Integer, docNum As Integer, message As String = ""
                If add(d, docEntry, docNum, message) Then
                    For Each s In d.Sources
                        s.ProcessSucceed = True
                        s.TargetDocEntry = docEntry
                        s.TargetDocNo = docNum
                        s.ProcessPostMessage = AfterAdd(s, d, data)
                    Next
                Else
                    For Each s In d.Sources
                        s.ProcessSucceed = False
                        s.ProcessMessage = message
                    Next
                End If
            Next
            Status(data, "Done: " & data.BaseDocs.Where(Function(b) b.ProcessSucceed).Select(Function(b) b.TargetDocEntry).Distinct().Count() & " document(s) created.")
        End Sub

        ''' <summary>Adds the planned document through the DI API; False with the DI's message when it fails.</summary>
        Public Shared Function AddDocument(d As DocGenTargetDocument, ByRef docEntry As Integer, ByRef docNum As Integer, ByRef message As String) As Boolean
            Dim company = Globals.SBOCompany
            Dim doc As SAPbobsCOM.Documents = Nothing
            Try
                doc = company.GetBusinessObject(If(d.IsDraft, SAPbobsCOM.BoObjectTypes.oDrafts, d.ObjectType))
                If d.IsDraft Then doc.DocObjectCode = d.ObjectType
                doc.CardCode = d.CardCode
                If d.NumAtCard <> "" Then doc.NumAtCard = d.NumAtCard
                If d.ShipToCode <> "" Then doc.ShipToCode = d.ShipToCode
                If d.DocCurrency <> "" Then doc.DocCurrency = d.DocCurrency
                If d.Series > 0 Then doc.Series = d.Series
                doc.DocDate = d.DocDate
                doc.TaxDate = d.TaxDate
                doc.DocDueDate = d.DocDueDate
                If d.Comments <> "" Then doc.Comments = d.Comments
                If d.ReserveInvoice Then doc.ReserveInvoice = SAPbobsCOM.BoYesNoEnum.tYES
                For Each kv In d.UserFields
                    doc.UserFields.Fields.Item(kv.Key).Value = kv.Value
                Next
                For i = 0 To d.Lines.Count - 1
                    Dim l = d.Lines(i)
                    If i > 0 Then doc.Lines.Add()
                    If l.BaseType > 0 Then
                        doc.Lines.BaseType = l.BaseType
                        doc.Lines.BaseEntry = l.BaseEntry
                        doc.Lines.BaseLine = l.BaseLine
                    End If
                    doc.Lines.ItemCode = l.ItemCode
                    doc.Lines.Quantity = l.Quantity
                    doc.Lines.Price = l.Price
                    If l.TaxCode <> "" Then doc.Lines.TaxCode = l.TaxCode
                    If l.WarehouseCode <> "" Then doc.Lines.WarehouseCode = l.WarehouseCode
                Next
                For i = 0 To d.Expenses.Count - 1
                    Dim x = d.Expenses(i)
                    If i > 0 Then doc.Expenses.Add()
                    doc.Expenses.ExpenseCode = x.ExpenseCode
                    doc.Expenses.LineTotal = x.LineTotal
                    If x.TaxCode <> "" Then doc.Expenses.TaxCode = x.TaxCode
                Next
                If doc.Add() <> 0 Then
                    message = company.GetLastErrorCode() & " " & company.GetLastErrorDescription()
                    Return False
                End If
                docEntry = CInt(company.GetNewObjectKey())
                Globals.ReleaseObject(doc)
                doc = company.GetBusinessObject(If(d.IsDraft, SAPbobsCOM.BoObjectTypes.oDrafts, d.ObjectType))
                doc.GetByKey(docEntry)
                docNum = doc.DocNum
                Return True
            Catch ex As Exception
                message = ex.Message
                Return False
            Finally
                Globals.ReleaseObject(doc)
            End Try
        End Function

        ' After the target is added: closes the base document if it is still open (not for a draft target),
        ' deletes a base draft; "" when all went well, else what failed.
        Private Shared Function AfterAdd(s As DocGenBaseDocModel, d As DocGenTargetDocument, data As DocGenProcessModel) As String
            Dim isBaseDraft = s.DocType = SAPbobsCOM.BoObjectTypes.oDrafts
            If isBaseDraft AndAlso Not data.DeleteDraft Then Return ""
            If Not isBaseDraft AndAlso (d.IsDraft OrElse Not data.CloseBaseDocs) Then Return ""
            Dim company = Globals.SBOCompany
            Dim doc As SAPbobsCOM.Documents = Nothing
            Try
                doc = company.GetBusinessObject(s.DocType)
                If Not doc.GetByKey(s.BaseDocEntry) Then Return "Created; base document not found afterwards"
                If isBaseDraft Then
                    If doc.Remove() <> 0 Then Return "Created; the draft was not deleted: " & company.GetLastErrorDescription()
                ElseIf doc.DocumentStatus = SAPbobsCOM.BoStatus.bost_Open Then
                    If doc.Close() <> 0 Then Return "Created; the base document was not closed: " & company.GetLastErrorDescription()
                End If
                Return ""
            Catch ex As Exception
                Return "Created; " & ex.Message
            Finally
                Globals.ReleaseObject(doc)
            End Try
        End Function

        ' The wizard's Stop button sets its "flag" to 1 while a run goes on.
        Private Shared Function StopRequested() As Boolean
            Try
                Return CInt(Globals.SBOApplication.Forms.Item("VALRABEX_ATX_DGW").DataSources.DataTables.Item("dt").GetValue("flag", 0)) = 1
            Catch
                Return False
            End Try
        End Function

        Friend Shared Sub Status(data As DocGenProcessModel, text As String)
            Try
                If data.LabelStatus IsNot Nothing Then data.LabelStatus.Caption = text
            Catch
            End Try
        End Sub

    End Class

End Namespace
