''' <summary>
''' A first-in, first-out queue of ShellCommand objects with no added behaviour.
''' </summary>
Public Class ShellCommandQueue
    Inherits Queue(Of ShellCommand)


    #Region "Constructors"

    Public Sub New()

    End Sub

    #End Region

End Class
