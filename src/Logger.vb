' Wraps one shared log4net logger and sends errors both to the log and, through
' SetStatusBarMessage, to the status bar; a failure while reporting is itself logged, not thrown.
Imports System.Web
Imports log4net

Public Class Logger
    Public Shared Log As ILog = log4net.LogManager.GetLogger("RollingFileAppender")

    Public Shared Sub Ex(ByVal ex As Exception, Optional ByVal msg As String = "", Optional showStatusBar As Boolean = True)
        Try
            Log.Error(ex)
            ' The status text is msg plus the exception message, shown as an error, so an empty
            ' msg gives text starting with " - Exception.".
            If (showStatusBar) Then
                AvataxCommonBiz.SetStatusBarMessage(msg + " - Exception. " + ex.Message)
            End If
        Catch exInner As Exception
            Log.Error(exInner)
        End Try
    End Sub

    Public Shared Sub ErrorMsg(ByVal msg As String)
        Try
            ' Only the logged copy is HTML-encoded; the status bar shows msg unchanged.
            Log.Error(HttpUtility.HtmlEncode(msg))
            AvataxCommonBiz.SetStatusBarMessage(msg)
        Catch exInner As Exception
            Log.Error(exInner)
        End Try
    End Sub

End Class
