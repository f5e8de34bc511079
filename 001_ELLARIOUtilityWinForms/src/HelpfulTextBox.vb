Imports System.ComponentModel

''' <summary>
''' A TextBox that shows a grey hint text (cue banner) while it is empty and not focused.
''' </summary>
Public Class HelpfulTextBox
    Inherits TextBox

    Private Const WM_PAINT As Integer = &HF

    Private _helpfulText As String = ""
    ''' <summary>
    ''' Gets or sets the hint text shown while the box is empty.
    ''' </summary>
    <Browsable(True), Category("Appearance"), DefaultValue(""), _
    Description("The grey text shown while nothing has been entered.")> _
    Public Property HelpfulText As String
        Get
            Return _helpfulText
        End Get
        Set(value As String)
            _helpfulText = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The hint is drawn over the box after it paints itself.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_PAINT AndAlso ShowsHelpfulText() Then
            Using g As System.Drawing.Graphics = CreateGraphics()
                TextRenderer.DrawText(g, _helpfulText, Font, ClientRectangle, SystemColors.GrayText, BackColor, _
                                      TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' True while the hint text is to be seen: the box is empty and has no focus.
    ''' </summary>
    Public Function ShowsHelpfulText() As Boolean
        Return Not String.IsNullOrEmpty(_helpfulText) AndAlso TextLength = 0 AndAlso Not Focused
    End Function

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

End Class
