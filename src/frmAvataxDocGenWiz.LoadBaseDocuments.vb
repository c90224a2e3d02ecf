''' <summary>
''' Document wizard: the step that loads the base documents to choose from.
''' </summary>
Partial Public Class frmAvataxDocGenWiz

    Private Sub LoadBaseDocuments()
        Throw New NotImplementedException("frmAvataxDocGenWiz.LoadBaseDocuments: comes with the document wizard issue")
    End Sub

End Class
