' Shows a modal Abort/Retry/Ignore dialog for an operation failure and returns the user's choice
' as an OperationResult. One shared form instance is reused or rebuilt, filled with the message,
' sized to fit, shown, and then disposed. When a manager name is given, a check box lets the user
' apply the choice to that manager's later failures through OperationManager's stored decision.
' That stored decision can also skip the dialog entirely.
Namespace Actions
Public Class AbortRetryIgnoreBox
    Private Shared _instance As AbortRetryIgnoreBox

    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Icon = Nothing
    End Sub

    ''' <summary>
    ''' Reads the check box on the shared form that Show last created.
    ''' </summary>
    Public Shared ReadOnly Property AllChecked() As Boolean
        Get
            Return _instance.chkAll.Checked
        End Get
    End Property

    Public Shared Function Show(ByVal message As String, ByVal ex As Exception) As OperationResult
        ' An empty manager name hides the apply-to-all check box, and no stored decision is
        ' consulted.
        Return AbortRetryIgnoreBox.Show(message, "", ex)
    End Function

    Public Shared Function Show(ByVal message As String, ByVal managerName As String, ByVal ex As Exception) As OperationResult
        If _instance Is Nothing Then
            _instance = New AbortRetryIgnoreBox
        End If
        ' Show disposes the form at the end of each call, so the next call builds a fresh one
        ' here.
        If _instance.IsDisposed Then
            _instance = New AbortRetryIgnoreBox
        End If

        If ex IsNot Nothing Then
            message &= Environment.NewLine & Environment.NewLine & ex.Message
        End If
        message &= Environment.NewLine
        _instance.btnMessage.Text = message

        AdjustSize(message)

        Dim displayDecisionBox As Boolean
        Dim choice As OperationResult = OperationResult.Pending
        ' An empty name and the literal "None" both mean no stored decision is read or saved.
        displayDecisionBox = (managerName <> "None" And managerName <> "")
        If displayDecisionBox Then
            _instance.chkAll.Visible = True
            choice = OperationManager.GetDecision(managerName)
            ' A stored Abort or Retry is not replayed; it resets to Pending, so the dialog is
            ' shown again. Any other stored result, such as Ignore, is returned without showing
            ' the form.
            Select Case choice
                Case OperationResult.Abort, OperationResult.Retry
                    choice = OperationResult.Pending
            End Select

        Else
            _instance.chkAll.Visible = False
        End If

        Dim result As OperationResult
        If choice = OperationResult.Pending Then
            ' The DialogResult is converted to OperationResult by its numeric value, so the
            ' buttons' DialogResult values have to line up with OperationResult members.
            result = CType(_instance.ShowDialog(), OperationResult)
            If displayDecisionBox Then
                ' The choice is saved only when the user ticked the check box. A saved Abort or
                ' Retry will still prompt next time, because those are reset above.
                If _instance.chkAll.Checked Then
                    OperationManager.SetDecision(managerName, result)
                End If
            End If
        Else
            result = choice
        End If
        If _instance IsNot Nothing Then
            If Not _instance.IsDisposed() Then
                _instance.Dispose()
            End If
        End If

        Return result
    End Function

    Private Sub AbortRetryIgnoreBox_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Refuses a close that carries Cancel, such as from the title-bar close button, so the
        ' dialog ends only through a button that sets another result.
        If Me.DialogResult = DialogResult.Cancel Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Doubles the width while the text needs over twice the button height and a doubled width would
    ''' need fewer lines, then grows the form by the remaining shortfall; the button's four-side anchor
    ''' makes it follow. E.g. height 40, text 60: form grows 20 and the text fits.
    ''' </summary>
    Private Shared Sub AdjustSize(ByVal msg As String)
        Dim go As Boolean
        Dim wide As Boolean = True
        With _instance.btnMessage
            While Not go
                Dim size As SizeF = TextRenderer.MeasureText(msg, .Font, .Size, TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)
                If wide AndAlso size.Height > 2 * .Height AndAlso TextRenderer.MeasureText(msg, .Font, New System.Drawing.Size(.Width * 2, .Height), TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding).Height < size.Height Then
                    Dim oldWidth As Integer = .Width
                    _instance.Width += .Width
                    wide = .Width > oldWidth
                ElseIf size.Height > .Height Then
                    _instance.Height += CInt(size.Height) - .Height
                    go = True
                Else
                    go = True
                End If
            End While
        End With
    End Sub

End Class
End Namespace
