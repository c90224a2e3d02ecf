' Creates the target documents of the document wizard from its base documents (service-layer mode).
Imports System.Threading.Tasks

Namespace Global.Valrabex.AvataxLogic

    Public Class DocGenWizardServiceLayer

        ''' <summary>Records the outcome on each of data.BaseDocs.</summary>
        Public Function Process(target As DocGenTargetModel, data As DocGenProcessModelServiceLayer) As Task
            Throw New NotImplementedException("DocGenWizardServiceLayer.Process: comes with the document wizard issue")
        End Function

    End Class

End Namespace
