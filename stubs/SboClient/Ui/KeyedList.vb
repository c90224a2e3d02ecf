' Client stand-in (UI API): what the keyed collections share (data tables, DB and user data sources, forms,
' items, matrix columns, choose-from-lists): a list of objects with a key, counted, found by key or by position.
Namespace SAPbouiCOM

    ''' <summary>Objects in the order added, each with its own key (a second object of the same key is refused).</summary>
    Public MustInherit Class KeyedList(Of T As Class)
        Protected ReadOnly list As New List(Of T)
        Private ReadOnly lockCount As Boolean

        ''' <summary>lockCount: Count takes the UI lock (as some collections do).</summary>
        Friend Sub New(Optional lockCount As Boolean = False)
            Me.lockCount = lockCount
        End Sub

        ''' <summary>The object's key (its UniqueID, TableName or UID).</summary>
        Protected MustOverride Function KeyOf(x As T) As String

        ''' <summary>The text of the ArgumentException of Item for a key that is not there.</summary>
        Protected MustOverride Function NotFound(key As String) As String

        Public ReadOnly Property Count As Integer
            Get
                If Not lockCount Then Return list.Count
                Using UiGate.Hold()
                    Return list.Count
                End Using
            End Get
        End Property

        ''' <summary>By key (a String) or by position; throws when no object has the key.</summary>
        Public Function Item(index As Object) As T
            Using UiGate.Hold()
                If TypeOf index Is String Then
                    Dim x = Find(CStr(index))
                    If x Is Nothing Then Throw New ArgumentException(NotFound(CStr(index)))
                    Return x
                End If
                Return list(CInt(index))
            End Using
        End Function

        ''' <summary>Adds the new object unless one of the key is there (then throws with the text).</summary>
        Protected Function AddUnique(key As String, duplicate As String, make As Func(Of T)) As T
            Using UiGate.Hold()
                If Has(key) Then Throw New ArgumentException(duplicate)
                Dim x = make()
                list.Add(x)
                Return x
            End Using
        End Function

        Friend Function Find(key As String) As T
            Using UiGate.Hold()
                Return list.FirstOrDefault(Function(x) KeyOf(x) = key)
            End Using
        End Function

        Friend Function Has(key As String) As Boolean
            Using UiGate.Hold()
                Return list.Any(Function(x) KeyOf(x) = key)
            End Using
        End Function

        Friend ReadOnly Property All As List(Of T)
            Get
                Return list
            End Get
        End Property
    End Class

End Namespace
