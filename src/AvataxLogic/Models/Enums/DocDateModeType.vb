' How the document wizard sets the posting and document dates of a target document (the wizard's "postdat" box,
' stored in a parameter set as U_UseBsDocPstDate).
Namespace Global.Valrabex.AvataxLogic.Models.Enums

    Public Enum DocDateModeType
        ''' <summary>"postdat" ticked: the dates of the current base document (the first one of a consolidated target).</summary>
        CurrentDate = 0
        ''' <summary>"postdat" not ticked: the posting and document dates entered in the wizard.</summary>
        DocDate = 1
    End Enum

End Namespace
