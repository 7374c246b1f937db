Imports System.Runtime.CompilerServices
Imports System.Threading

Module CompilerExtensions
    <Extension()>
    Public Function WithCancellation(Of T)(task As Task(Of T), cancellationToken As CancellationToken) As Task(Of T)
        ' If the task is already completed then we don't need to install a continuation that might not run immediately anyway
        If (task.IsCompleted) Then Return task

        ' If the token fires first, the returned task is cancelled while the source keeps running.
        ' Otherwise its result or exception flows through.
        Return task.ContinueWith(Function(completedTask As Task(Of T)) completedTask.GetAwaiter().GetResult(), cancellationToken, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.[Default])
    End Function
End Module
