''' <summary>
''' Exception carrying an Action that a handler can invoke with a DisplayBox.
''' </summary>
Public Class TargetException
    Inherits Exception

    Public DisplayDelegate As Action(Of DisplayBox)

    Public Sub New(ByVal message As String, ByVal action As Action(Of DisplayBox))
        MyBase.New(message)
        DisplayDelegate = action
    End Sub

End Class
