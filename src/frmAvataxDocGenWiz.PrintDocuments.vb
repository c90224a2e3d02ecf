''' <summary>
''' Document wizard: printing the created documents.
''' </summary>
Partial Public Class frmAvataxDocGenWiz

    Private Sub PrintDocuments()
        Throw New NotImplementedException("frmAvataxDocGenWiz.PrintDocuments: comes with the document wizard issue")
    End Sub

End Class
