' Tax calculation on an open sales-document form: calculates and sets the tax on the form, or previews it.
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class VisualBiz

        Public Shared Function VisualFormTaxCalculateAndSet(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean, draftBeingCreated As Boolean, flag As Boolean) As FunctionResult
            Throw New NotImplementedException("VisualBiz.VisualFormTaxCalculateAndSet: comes with the tax calculation issue")
        End Function

        Public Shared Sub PreviewFormTaxCalculate(form As SAPbouiCOM.Form, isFormDataEvent As Boolean, isCancelInvoice As Boolean)
            Throw New NotImplementedException("VisualBiz.PreviewFormTaxCalculate: comes with the tax calculation issue")
        End Sub

    End Class

End Namespace
