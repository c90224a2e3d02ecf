' How the document wizard sets the due date of a target document (the wizard's "delmode" code in each comment;
' "terms" are the days of the target customer's payment terms, OCTG."ExtraDays").
Namespace Global.Valrabex.AvataxLogic.Models.Enums

    Public Enum DocDueDateModeType
        ''' <summary>"UI" (user input), and any unknown code: the delivery date entered in the wizard.</summary>
        UseTargetDeliveryDateAsDueDate = 0
        ''' <summary>"TT": today + terms.</summary>
        AddTargetTemplatePaymentTermDays = 1
        ''' <summary>"DT": the base document's posting date + terms.</summary>
        AddDocumentDateDays = 2
        ''' <summary>"UT": the target document's posting date + terms.</summary>
        UseTargetTemplateAsDueDate = 3
    End Enum

End Namespace
