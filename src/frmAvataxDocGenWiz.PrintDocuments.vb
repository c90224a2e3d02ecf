''' <summary>
''' Document wizard: printing the created documents.
''' </summary>
Partial Public Class frmAvataxDocGenWiz

    ''' <summary>
    ''' Prints each target document of the selection grid (its "Created" entry, once each) through the client:
    ''' opens it in its form, activates the client's print menu (520) and closes the form again.
    ''' </summary>
    Private Sub PrintDocuments()
        Try
            Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            Dim dtSel As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dtgridSel")
            Dim dtPar As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("dt")
            ' Drafts print from the draft form; documents from the form of the target type.
            Dim objType As Integer = If(dtPar.GetValue("draft", 0) = "Y", 112, GlobalFunctions.GetDocumentType(CStr(dtPar.GetValue("tardoc", 0))))
            Dim printed As New List(Of Integer)
            For i = 0 To dtSel.Rows.Count - 1
                Dim entry = CInt(dtSel.GetValue("Created", i))
                If entry < 1 OrElse printed.Contains(entry) Then Continue For
                Dim docForm = HandleSAPB1.SBO_Application.OpenForm(CType(objType, SAPbouiCOM.BoFormObjectEnum), "", CStr(entry))
                HandleSAPB1.SBO_Application.ActivateMenuItem("520")
                docForm.Close()
                printed.Add(entry)
            Next
            If printed.Count = 0 Then
                AvataxCommonBiz.SetStatusBarMessage("There are no created documents to print.", "warning", "PrintDocuments", False, False)
            Else
                AvataxCommonBiz.SetStatusBarMessage(printed.Count & " document(s) sent to the printer.", "success", "PrintDocuments", False, False)
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
