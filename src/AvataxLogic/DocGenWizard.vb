' Creates the target documents of the document wizard from its base documents (standard mode).
Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenWizard

        ''' <summary>Records the outcome on each of data.BaseDocs.</summary>
        Public Sub Process(target As DocGenTargetModel, data As DocGenProcessModel)
            Throw New NotImplementedException("DocGenWizard.Process: comes with the document wizard issue")
        End Sub

    End Class

End Namespace
