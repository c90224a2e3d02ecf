''' <summary>
''' Document wizard: the step that loads the base documents to choose from.
''' </summary>
Partial Public Class frmAvataxDocGenWiz

    ''' <summary>
    ''' Leaves pane 3 (target document, base types, filters, customers) for the base-document pane 5 and
    ''' searches the base documents with those choices at once; Find on pane 5 searches again.
    ''' </summary>
    Private Sub LoadBaseDocuments()
        Dim oForm As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
        oForm.PaneLevel = 5
        LoadFindDocuments()
    End Sub

End Class
