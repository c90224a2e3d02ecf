''' <summary>
''' Holds a user-defined table entry as a code and name pair.
''' </summary>
Public Class BasicUDTVO
    Public Property Code As String
    Public Property Name As String

    Public Sub New(ByVal pCode As String, ByVal pName As String)
        Me.Code = pCode
        Me.Name = pName
    End Sub
End Class
