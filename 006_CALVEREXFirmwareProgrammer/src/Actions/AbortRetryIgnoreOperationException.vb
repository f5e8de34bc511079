' Exception that carries an operation's Abort, Retry or Ignore outcome up the call stack. It is
' built either directly from an OperationResult or from a dialog's DialogResult.
Imports System.Windows.Forms

Namespace Actions
Public Class AbortRetryIgnoreOperationException
    Inherits Exception

    Public Result As OperationResult

    Public Sub New(ByVal result As OperationResult)
        Me.Result = result
    End Sub

    Public Sub New(ByVal result As DialogResult)
        Select Case result
            Case DialogResult.Abort
                Me.Result = OperationResult.Abort
            Case DialogResult.Retry
                Me.Result = OperationResult.Retry
            Case DialogResult.Ignore
                Me.Result = OperationResult.Ignore
            ' Any other DialogResult, such as Cancel or OK, has no matching outcome and is
            ' rejected.
            Case Else
                Throw New ArgumentException("The AbortRetryIgnoreOperationException cannot handle " & result.ToString)
        End Select
    End Sub
End Class
End Namespace
