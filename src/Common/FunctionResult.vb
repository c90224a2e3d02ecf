' The outcome of a library call (success flag, error text and payload).
Namespace Global.Valrabex.Common

    Public Class FunctionResult
        Public Property succeed As Boolean
        Public Property [error] As String = ""
        Public Property returnObject As Object

        ''' <summary>Success, with the payload (if any) in returnObject.</summary>
        Public Sub SetSucceed(Optional value As Object = Nothing)
            succeed = True
            [error] = ""
            returnObject = value
        End Sub

        ''' <summary>
        ''' The flag itself decides: SetSucceed(False) is a failure without a message (returnObject
        ''' holds the flag either way).
        ''' </summary>
        Public Sub SetSucceed(value As Boolean)
            succeed = value
            [error] = ""
            returnObject = value
        End Sub

        ''' <summary>
        ''' Failure with a message. returnObject holds the flag, which callers read as "only skip,
        ''' do not cancel" (SapForms.CheckFormStatus).
        ''' </summary>
        Public Sub SetFailed(message As String, Optional flag As Boolean = False)
            succeed = False
            [error] = message
            returnObject = flag
        End Sub

        Public Sub SetFailed(ex As Exception)
            SetFailed(ex.Message)
        End Sub
    End Class

End Namespace
