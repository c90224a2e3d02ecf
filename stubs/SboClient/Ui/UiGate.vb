' Client stand-in (UI API): the one lock around the UI objects (the add-on's background threads call them
' directly) and the record of the add-on's own threads that the `wait` command waits for.
Imports System.Threading

Namespace SAPbouiCOM

    Friend NotInheritable Class UiGate
        Friend Shared ReadOnly Gate As New Object
        ''' <summary>The thread that connected (the add-on's UI thread).</summary>
        Friend Shared UiThread As Thread
        Private Shared ReadOnly workers As New HashSet(Of Thread)
        ''' <summary>Pool threads already busy when the add-on connected (e.g. a test runner's own).</summary>
        Private Shared poolBaseline As Integer

        ''' <summary>Called on connect, on the add-on's UI thread.</summary>
        Friend Shared Sub Start()
            UiThread = Thread.CurrentThread
            poolBaseline = PoolBusy()
        End Sub

        ''' <summary>Takes the lock until the result is disposed: `Using UiGate.Hold() … End Using`. A thread
        ''' other than the UI thread and the thread pool's is recorded as the add-on's background work.</summary>
        Friend Shared Function Hold() As IDisposable
            Monitor.Enter(Gate)
            Dim t = Thread.CurrentThread
            If UiThread IsNot Nothing AndAlso t IsNot UiThread AndAlso Not t.IsThreadPoolThread Then workers.Add(t)
            Return New Releaser()
        End Function

        Private Class Releaser
            Implements IDisposable
            Public Sub Dispose() Implements IDisposable.Dispose
                Monitor.Exit(Gate)
            End Sub
        End Class

        ''' <summary>True while a recorded thread of the add-on is alive or more pool threads work than at connect.</summary>
        Friend Shared Function Busy() As Boolean
            Dim alive As Boolean
            SyncLock Gate
                workers.RemoveWhere(Function(w) Not w.IsAlive)
                alive = workers.Count > 0
            End SyncLock
            Return alive OrElse PoolBusy() > poolBaseline
        End Function

        Private Shared Function PoolBusy() As Integer
            Dim freeWorkers, freeIo, maxWorkers, maxIo As Integer
            ThreadPool.GetAvailableThreads(freeWorkers, freeIo)
            ThreadPool.GetMaxThreads(maxWorkers, maxIo)
            Return maxWorkers - freeWorkers
        End Function
    End Class

End Namespace
