''' <summary>
''' Holds an id, name and description; SetCflResult is a callback type receiving a list of them.
''' </summary>
Public Class CflData

    Public Property Id As String
    Public Property Name As String
    Public Property Desc As String

    Delegate Sub SetCflResult(ByVal cflData As List(Of CflData))

End Class
