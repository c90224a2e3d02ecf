' Holds shared process state: the oCompany connection the helper functions use, startup flags, a
' line map list, a resource manager and document prefixes.
Imports SAPbobsCOM
Imports System.Resources

Module GlobalObjects
    Public oCompany As SAPbobsCOM.Company
    Public oStarted As Boolean = False
    Public settingsLoaded As Boolean = False
    ''' <summary>
    ''' Private, so it is read and changed only through SetModal, GetModal and ClearModal;
    ''' ClearModal resets it to Nothing.
    ''' </summary>
    Dim gs_modalform As String
    Public gForm As String
#Region "Sap Business one Objects & Variables Declaration"


    Public Sub SetModal(ByVal pForm As String)
        gs_modalform = pForm
    End Sub

    Public Function GetModal() As String
        GetModal = gs_modalform
    End Function

    Public Sub ClearModal()
        gs_modalform = Nothing
    End Sub
#End Region


    Public gLineMap As List(Of LineMap)

    Public Const ConstDownPaymentPrefix As String = "DP"
    Public Const ConstCancelInvoicePrefix As String = "C"

    Public DbRes As ResourceManager

End Module

Friend Class StaticClass
    Public Shared calculated As Boolean
End Class
