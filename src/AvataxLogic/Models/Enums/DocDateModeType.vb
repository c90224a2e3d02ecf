' How the document wizard sets the posting date of a target document (the wizard's "postdat" box).
Namespace Global.Valrabex.AvataxLogic.Models.Enums

    Public Enum DocDateModeType
        ''' <summary>"postdat" ticked: the posting date entered in the wizard.</summary>
        CurrentDate = 0
        ''' <summary>"postdat" not ticked.</summary>
        DocDate = 1
    End Enum

End Namespace
