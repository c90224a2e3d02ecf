' How the document wizard sets the due date of a target document (the wizard's "delmode" code in each comment).
Namespace Global.Valrabex.AvataxLogic.Models.Enums

    Public Enum DocDueDateModeType
        ''' <summary>"UI", and any unknown code: the delivery date entered in the wizard.</summary>
        UseTargetDeliveryDateAsDueDate = 0
        ''' <summary>"TT"</summary>
        AddTargetTemplatePaymentTermDays = 1
        ''' <summary>"DT"</summary>
        AddDocumentDateDays = 2
        ''' <summary>"UT"</summary>
        UseTargetTemplateAsDueDate = 3
    End Enum

End Namespace
