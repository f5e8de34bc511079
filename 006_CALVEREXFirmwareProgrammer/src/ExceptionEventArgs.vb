' Carries an Exception as event data through the generic EventArgs(Of Exception) base.
Imports ELLARIO.Utility

Public Class ExceptionEventArgs
    Inherits EventArgs(Of Exception)

    Public Sub New(ByVal ex As Exception)
        MyBase.New(ex)
    End Sub
End Class
