Namespace CustomMessageBox
    ''' <summary>
    ''' A message box with up to three buttons of the caller's text and an optional check box.
    ''' DialogBoxResult tells which button closed it, in the order given to SetButtons.
    ''' </summary>
    Friend Class MsgBox
        Inherits Form

        ''' <summary>
        ''' All three controls are docked; see the order of the Controls.Add calls in the
        ''' constructor for how they stack.
        ''' </summary>
        Private ReadOnly _text As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(12)}
        Private ReadOnly _checkbox As New CheckBox With {.Dock = DockStyle.Bottom, .Visible = False, .Padding = New Padding(12, 0, 0, 0)}
        Private ReadOnly _buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}

        ''' <summary>
        ''' Only a button click sets this; if the form is closed another way, such as the close box,
        ''' the property keeps its earlier value, which starts as the default, the same value as the
        ''' first button.
        ''' </summary>
        Public Property DialogBoxResult As DialogBoxResult

        Public ReadOnly Property CheckboxChecked As Boolean
            Get
                ' Stays False and hidden unless SetCheckbox was called before the form was shown.
                Return _checkbox.Checked
            End Get
        End Property

        Public Sub New(ByVal text As String, ByVal caption As String)
            Me.Text = caption
            _text.Text = text
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 170)
            ' Docking lays out the last added control first, so the button row sits at the very
            ' bottom, the check box just above it, and the label fills the space left.
            Controls.Add(_text)
            Controls.Add(_checkbox)
            Controls.Add(_buttons)
        End Sub

        Public Sub SetButtons(ByVal ParamArray captions As String())
            ' Calling SetButtons again replaces the earlier buttons.
            _buttons.Controls.Clear()
            ' Right-to-left flow: added last to first so Button1 stands leftmost.
            For i As Integer = captions.Length - 1 To 0 Step -1
                ' The Tag is the caption's index cast to DialogBoxResult: captions "Yes", "No",
                ' "Cancel" give values 0, 1 and 2 and names Button1 to Button3.
                Dim b As New Button With {.Text = captions(i), .Tag = CType(i, DialogBoxResult), .Name = "Button" & (i + 1)}
                AddHandler b.Click, AddressOf Button_Click
                _buttons.Controls.Add(b)
            Next
        End Sub

        Public Sub SetCheckbox(ByVal text As String, ByVal checked As Boolean)
            _checkbox.Text = text
            _checkbox.Checked = checked
            _checkbox.Visible = True
        End Sub

        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogBoxResult = CType(CType(sender, Button).Tag, DialogBoxResult)
            ' Setting DialogResult closes a form shown with ShowDialog; the button that was
            ' pressed is read from DialogBoxResult, because DialogResult is always OK.
            DialogResult = Windows.Forms.DialogResult.OK
        End Sub
    End Class
End Namespace
