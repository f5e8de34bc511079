' Runs an action with one argument and repeats it while it throws an
' AbortRetryIgnoreOperationException carrying Retry. Success is set only when a run completes, and
' other exceptions propagate to the caller.
Namespace Actions
Public Class RetryAbortOperation(Of T)
    Public Success As Boolean

    Public Sub New(ByVal action As Action(Of T), ByVal param As T)
        Dim result As OperationResult

        Do
            Try
                action.Invoke(param)
                Success = True
                result = OperationResult.Success
            Catch ex As AbortRetryIgnoreOperationException
                result = ex.Result
            End Try
        Loop While result = OperationResult.Retry
    End Sub
End Class
End Namespace
