Imports System.ComponentModel

''' <summary>
''' A rule that gives the occurrences of a word in the log grid their colors and font style.
''' </summary>
Public Class DataGridViewWordColoringRule
    <DefaultValue("")> _
    Public Property Text As String = ""

    <DefaultValue("Empty")> _
    Public Property FontColor As String = "Empty"

    <DefaultValue("Empty")> _
    Public Property BackgroundColor As String = "Empty"

    Public Property Style As FontStyle

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String, ByVal fontColor As String, ByVal backColor As String)
        Me.Text = text
        Me.FontColor = fontColor
        BackgroundColor = backColor
    End Sub
End Class
