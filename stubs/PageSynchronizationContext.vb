' Stand-in: ASP.NET's own synchronization context for page requests, which Mono's System.Web lacks. Without one, the
' continuations of a page's Async Sub handlers (Page_Load, click handlers) run on the thread pool: the page renders
' without waiting for them, and an exception after an Await ends the whole web host process.
' Global.asax.vb installs one for each page request. It queues the continuations and counts the Async Subs started
' under it (OperationStarted/OperationCompleted); the page runs the queue on its own request thread at LoadComplete,
' PreRenderComplete and SaveStateComplete until all of them have ended, so their exceptions, redirects and control
' changes happen inside the page as in ASP.NET. Mono keeps HttpContext.Current in the thread's call context, which a
' continuation run under a captured ExecutionContext does not see: Install suppresses the ExecutionContext flow for
' the page, so the continuations run in the request thread's own context. What is posted once the page has unloaded (the
' continuations of a Task the page started and did not await, as Gbl.SendUserAlertEmail's) runs on the thread pool, as
' ASP.NET runs it after the request.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Web.UI

Public Class PageSynchronizationContext
    Inherits SynchronizationContext

    Private ReadOnly queue As New BlockingCollection(Of Action)
    Private running As Integer
    Private ended As Boolean

    ''' <summary>
    ''' Makes a new context current on the request thread; pg runs its queue after its own handlers of the three
    ''' events and removes it again when it unloads.
    ''' </summary>
    Public Shared Sub Install(pg As Page)
        Dim sc As New PageSynchronizationContext
        SetSynchronizationContext(sc)
        ExecutionContext.SuppressFlow()
        AddHandler pg.LoadComplete, AddressOf sc.Pump
        AddHandler pg.PreRenderComplete, AddressOf sc.Pump
        AddHandler pg.SaveStateComplete, AddressOf sc.Pump
        AddHandler pg.Unload, Sub()
                                  SetSynchronizationContext(Nothing)
                                  If ExecutionContext.IsFlowSuppressed Then ExecutionContext.RestoreFlow()
                                  SyncLock sc.queue
                                      sc.ended = True
                                  End SyncLock
                                  Dim act As Action = Nothing
                                  Do While sc.queue.TryTake(act)
                                      ThreadPool.QueueUserWorkItem(Sub(a) CType(a, Action).Invoke(), act)
                                  Loop
                              End Sub
    End Sub

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        SyncLock queue
            If Not ended Then queue.Add(Sub() d(state)) : Return
        End SyncLock
        ThreadPool.QueueUserWorkItem(Sub(s) d(s), state)
    End Sub

    Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
        d(state)
    End Sub

    Public Overrides Function CreateCopy() As SynchronizationContext
        Return Me
    End Function

    Public Overrides Sub OperationStarted()
        Interlocked.Increment(running)
    End Sub

    Public Overrides Sub OperationCompleted()
        Interlocked.Decrement(running)
        ' Wakes a Pump that waits for the last one.
        queue.Add(Sub()
                  End Sub)
    End Sub

    ''' <summary>
    ''' Runs the queued continuations on the calling thread until none is queued and no Async Sub is still running.
    ''' </summary>
    Private Sub Pump(sender As Object, e As EventArgs)
        Dim act As Action = Nothing
        Do
            If queue.TryTake(act) Then
                act()
            ElseIf Volatile.Read(running) > 0 Then
                queue.Take()()
            Else
                Exit Do
            End If
        Loop
    End Sub

End Class
