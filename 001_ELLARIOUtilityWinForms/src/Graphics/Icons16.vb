Imports System.IO

Namespace Global.ELLARIO.Graphics.Resources
    ''' <summary>
    ''' 16 pixel button images, embedded in this assembly.
    ''' </summary>
    Public NotInheritable Class Icons16

        ''' <summary>
        ''' Each image is read from the assembly once, on first access, and cached, so every later
        ''' read returns the same Image object to all callers.
        ''' </summary>
        Private Shared _open As Image
        Private Shared _save As Image

        Public Shared ReadOnly Property Open As Image
            Get
                If _open Is Nothing Then _open = Load("Open.png")
                Return _open
            End Get
        End Property

        Public Shared ReadOnly Property Save As Image
            Get
                If _save Is Nothing Then _save = Load("Save.png")
                Return _save
            End Get
        End Property

        Private Shared Function Load(ByVal fileName As String) As Image
            ' The resource name is the fixed namespace and class prefix plus fileName, for example
            ' "ELLARIO.Graphics.Resources.Icons16.Open.png"; if no embedded resource has that
            ' name, the stream is Nothing and the Bitmap constructor throws.
            Using stream As Stream = GetType(Icons16).Assembly.GetManifestResourceStream("ELLARIO.Graphics.Resources.Icons16." & fileName)
                Return New Bitmap(stream)
            End Using
        End Function

    End Class
End Namespace
