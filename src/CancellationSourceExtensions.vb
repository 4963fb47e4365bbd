' Wraps a cancellation token in a task that becomes canceled when the token is canceled.
Imports System.Threading


Public Module CancellationSourceExtensions
    Public Function AsTask(ByVal cancellationToken As CancellationToken) As Task
        Dim tcs = New TaskCompletionSource(Of Object)()
        ' Fires at once if already canceled; a token that never cancels leaves the task pending.
        cancellationToken.Register(Function() tcs.TrySetCanceled(), False)
        Return tcs.Task
    End Function
End Module
