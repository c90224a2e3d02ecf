' Client stand-in (UI API): the event objects passed to the add-on's handlers.
Namespace SAPbouiCOM

    Public Interface IChooseFromListEvent
        ReadOnly Property ChooseFromListUID As String
        ReadOnly Property SelectedObjects As DataTable
    End Interface

    ' An ItemEvent converts to both interfaces (the add-on assigns its pVal to them).
    Public Interface ChooseFromListEvent
        Inherits IChooseFromListEvent
    End Interface

    ''' <summary>
    ''' All of these properties can be set, so handlers can be given events built by hand; in SAP's
    ''' UI API the event objects come from the client and their properties are read-only.
    ''' </summary>
    Public Class ItemEvent
        Implements ChooseFromListEvent

        Public Property EventType As BoEventTypes
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property FormMode As BoFormMode
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
        Public Property InnerEvent As Boolean
        Public Property CharPressed As Integer

        Public Property ChooseFromListUID As String = "" Implements IChooseFromListEvent.ChooseFromListUID
        Public Property SelectedObjects As DataTable Implements IChooseFromListEvent.SelectedObjects

        Public Overrides Function ToString() As String
            Return String.Format("{0} form={1} item={2} col={3} row={4} before={5}", EventType, FormUID, ItemUID, ColUID, Row, BeforeAction)
        End Function
    End Class

    Public Class MenuEvent
        Public Property MenuUID As String = ""
        Public Property BeforeAction As Boolean
        Public Property InnerEvent As Boolean
    End Class

    Public Class BusinessObjectInfo
        Public Property EventType As BoEventTypes
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        ''' <summary>The business object type code, e.g. "13" for an A/R invoice.</summary>
        Public Property Type As String = ""
        Public Property ObjectKey As String = ""
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
    End Class

End Namespace
