Imports ELLARIO.Utility.Extensions
Imports System.ComponentModel

''' <summary>
''' A built-in filename textbox, with two buttons to select the file and to save the file.
''' </summary>
<DefaultBindingProperty("Text")> _
Public Class FileBox
    Inherits System.Windows.Forms.UserControl
    Implements INotifyPropertyChanged



    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event TextValidated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event SaveFileSelected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OpenFileSelected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FileNameChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private _dlgOpen As OpenFileDialog
    ''' <summary>
    ''' Get or set the OpenFileDialog to be used with the control. 
    ''' Properties of the resulting OpenFileDialog will be set automatically as appropriate to the correct values found in the FileBox properties.
    ''' </summary>
    <Browsable(False)> _
    Public Overridable Property OpenFileDialog As OpenFileDialog
        Get
            ' The dialog is created on first use, so Filter and InitialFolder can be stored
            ' before any dialog is shown. Assigning a new dialog discards the values held by
            ' the old one.
            If _dlgOpen Is Nothing Then _dlgOpen = New OpenFileDialog
            Return _dlgOpen
        End Get
        Set(value As OpenFileDialog)
            _dlgOpen = value
        End Set
    End Property

    Private _dlgSave As SaveFileDialog
    ''' <summary>
    ''' Get or set the SaveFileDialog to be used with the control.
    ''' Properties of the resulting SaveFileDialog will be set automatically as appropriate to the correct values found in the FileBox properties.
    ''' </summary>
    <Browsable(False)> _
    Public Overridable Property SaveFileDialog As SaveFileDialog
        Get
            If _dlgSave Is Nothing Then _dlgSave = New SaveFileDialog
            Return _dlgSave
        End Get
        Set(value As SaveFileDialog)
            _dlgSave = value
        End Set
    End Property

    Private _filename As String = ""

    Const FIELD_FILENAME As String = "Filename"
    <Description("The path and filename of the selected file or initial file."), _
    Browsable(True), _
    Bindable(True), _
    DefaultValue(""), _
    Category("File")> _
    Public Overridable Property Filename As String
        Get
            Return _filename
        End Get
        Set(value As String)
            ' The raw value is stored before the text box changes because the text box's
            ' TextChanged handler checks existence against _filename. Nothing is stored as
            ' given, but the displayed text is left as it was.
            _filename = value
            If value IsNot Nothing Then
                txtFile.Text = CompactString(value)
            End If
            OnPropertyChanged(FIELD_FILENAME)
            OnFileNameChanged(EventArgs.Empty)
        End Set
    End Property

    Private _filter As String = "All Files|*.*"
    ''' <summary>
    ''' Set the filter in the format 'Some File|*.ext1; *.ext2|All Files|*.*'
    ''' </summary>
    <Category("File"), _
    DefaultValue("All Files|*.*"), _
    Description("Set the filter in the format 'Some File|*.ext1; *.ext2|All Files|*.*'")> _
    Public Overridable Property Filter As String
        Get
            Return _filter
        End Get
        Set(value As String)
            _filter = value
            OpenFileDialog.Filter = value
            SaveFileDialog.Filter = value
            OnPropertyChanged("Filter")
        End Set
    End Property

    ''' <summary>
    ''' Get or set the initial directory of the dialog.
    ''' </summary>
    <Category("File"), _
    DefaultValue(0), _
    Description("Get or set the initial directory of the dialog.")> _
    Public Overridable Property InitialFolder As String
        Get
            ' The folder is held only by OpenFileDialog, and ShowOpenFileDialog overwrites it
            ' whenever a starting file is known.
            Return OpenFileDialog.InitialDirectory
        End Get
        Set(value As String)
            OpenFileDialog.InitialDirectory = value
            OnPropertyChanged("InitialFolder")
        End Set
    End Property

    ''' <summary>
    ''' Get or set the background color of the textbox. Default is window.
    ''' </summary>
    <Category("File"), _
    DefaultValue(GetType(Color), "Window")> _
    Public Property TextBackColor As Color
        Get
            Return txtFile.BackColor
        End Get
        Set(ByVal value As Color)
            txtFile.BackColor = value
            OnPropertyChanged("TextBackColor")
        End Set
    End Property

    ''' <summary>
    ''' Gets the textbox. 
    ''' </summary>
    Public ReadOnly Property TextBox As TextBox
        Get
            Return txtFile
        End Get
    End Property

    Private _checkPath As Boolean = True
    ''' <summary>
    ''' Get or set the type of path checking performed. If True, the file is checked for existence, and the text box will be highlighted in red if the File is not found.
    ''' </summary>
    <Category("File"), _
    Browsable(True), _
    DefaultValue(True), _
    Bindable(True), _
    Description("Get or set the type of path checking performed.")> _
    Public Property CheckPath As Boolean
        Get
            Return _checkPath
        End Get
        Set(value As Boolean)
            _checkPath = value
            OnPropertyChanged("CheckPath")
        End Set
    End Property

    ''' <summary>
    ''' The internly held Open File dialog button.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property OpenFileButton As Button
        Get
            Return btnOpen
        End Get
    End Property

    Private _openFileButtonVisible As Boolean = True
    ''' <summary>
    ''' Gets or sets the visibility of the OpenFileButton. 
    ''' </summary>
    <DefaultValue(True), _
    Browsable(True), _
    Bindable(True), _
    Description("Gets or sets the visibility of the OpenFileButton. "), _
    Category("File")> _
    Public Property OpenFileButtonVisible As Boolean
        Get
            Return _openFileButtonVisible
        End Get
        Set(value As Boolean)
            _openFileButtonVisible = value
            UpdateLayout()
        End Set
    End Property

    Private _saveFileButtonVisible As Boolean = True
    ''' <summary>
    ''' Gets or sets the visibility of the SaveFileButton. 
    ''' </summary>
    <Browsable(True), _
    Bindable(True), _
    Description("Gets or sets the visibility of the SaveFileButton. "), _
    DefaultValue(True), _
    Category("File")> _
    Public Overridable Property SaveFileButtonVisible As Boolean
        Get
            Return _saveFileButtonVisible
        End Get
        Set(value As Boolean)
            _saveFileButtonVisible = value
            UpdateLayout()
        End Set
    End Property

    Private _updatingText As Boolean
    ''' <summary>
    ''' Get or set the text of the filename entry box. This does not auto-compact the text within the textbox. To auto-compact the text, use the Filename property.
    ''' </summary>
    <Browsable(True), Description("Get or set the text of the filename entry box. This does not auto-compact the text within the textbox. To auto-compact the text, use the Filename property."), _
     Category("File"), _
     Bindable(True)> _
    Overrides Property Text As String
        Get
            Return txtFile.Text
        End Get
        Set(value As String)
            ' The value is shown as given, without compaction, and Filename is not changed.
            txtFile.Text = value
            'Twice-nested property chain prevented with bool flag _updatingText.
            If Not _updatingText Then
                ' On a nested call the text is still assigned and only the notification is
                ' suppressed.
                _updatingText = True
                OnPropertyChanged("Text")
                _updatingText = False
            End If
        End Set
    End Property

    Private _helpfulText As String = ""
    ''' <summary>
    ''' Gets or sets the cue banner text, the gray text when nothing has been entered.
    ''' </summary>
    <Browsable(True), Bindable(True), Description("Gets or sets the cue banner text, the gray text when nothing has been entered."), _
    Category("Appearance"), DefaultValue("")> _
    Public Property HelpfulText As String
        Get
            Return _helpfulText
        End Get
        Set(value As String)
            _helpfulText = value
            txtFile.HelpfulText = value
            OnPropertyChanged("HelpfulText")
        End Set
    End Property

    Private _allowDrop As Boolean = True

    <Global.System.ComponentModel.DefaultValueAttribute(True)> _
    Overrides Property AllowDrop As Boolean
        Get
            Return _allowDrop
        End Get
        Set(ByVal value As Boolean)
            ' MyBase.AllowDrop is set as well because the UserControl's own DragEnter and
            ' DragDrop only fire when it accepts drops.
            _allowDrop = value
            MyBase.AllowDrop = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        btnOpen.Image = ELLARIO.Graphics.Resources.Icons16.Open
        btnSave.Image = ELLARIO.Graphics.Resources.Icons16.Save
        btnSelectFolder.Image = ELLARIO.Graphics.Resources.Icons16.Open
        btnOpen.Text = ""
        btnSave.Text = ""
        btnSelectFolder.Text = ""
        btnOpen.Visible = _openFileButtonVisible
        btnSave.Visible = _saveFileButtonVisible
        UpdateLayout()

        'By default do not accept the button
        Dim form As Form = FindForm()
        If form IsNot Nothing Then
            _acceptButton = form.AcceptButton
            _cancelButton = form.CancelButton
        End If
        ' While the text box has focus, the form's Accept and Cancel buttons are cleared so
        ' Return and Escape reach the text box instead of the form. The Leave handler restores
        ' the buttons held in _acceptButton and _cancelButton. Both lambdas share the captured
        ' form variable.
        AddHandler txtFile.Enter, Sub(o, args)
                                      form = FindForm()
                                      If form Is Nothing AndAlso TypeOf (o) Is Control Then
                                          form = CType(o, Control).FindForm
                                      End If
                                      If form IsNot Nothing Then
                                          _acceptButton = form.AcceptButton
                                          _cancelButton = form.CancelButton
                                          form.AcceptButton = Nothing
                                          form.CancelButton = Nothing
                                      End If
                                  End Sub
        AddHandler txtFile.Leave, Sub(o, args)
                                      form = FindForm()
                                      If form Is Nothing AndAlso TypeOf (o) Is Control Then
                                          form = CType(o, Control).FindForm
                                      End If
                                      If form IsNot Nothing Then
                                          form.AcceptButton = _acceptButton
                                          form.CancelButton = _cancelButton
                                      End If
                                  End Sub
    End Sub

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        ShowOpenFileDialog()
    End Sub

    ''' <summary>
    ''' Shows the open file dialog. The dialog will try to use the text within the textbox, or if the text is empty, will try to use the value of the file name for the dialog default file.
    ''' </summary>
    ''' <returns>The result of the dialog.</returns>
    Public Overridable Function ShowOpenFileDialog() As DialogResult
        OpenFileDialog.AutoUpgradeEnabled = True
        OpenFileDialog.ShowHelp = False

        Dim checkfile As String = OpenFileDialog.FileName
        ' The starting file is taken in this order: the dialog's last FileName, then Filename,
        ' then whatever the text box shows.
        If String.IsNullOrEmpty(checkfile) Then checkfile = Filename
        If String.IsNullOrEmpty(checkfile) And Not String.IsNullOrEmpty(txtFile.Text) Then
            checkfile = txtFile.Text
        End If
        ' A known starting file moves the dialog to that file's folder and overrides
        ' InitialFolder.
        If Not String.IsNullOrEmpty(checkfile) Then
            OpenFileDialog.InitialDirectory = IO.Path.GetDirectoryName(checkfile) & "\"
        End If
        OpenFileDialog.FileName = checkfile
        Invalidate()
        Dim result As DialogResult = OpenFileDialog.ShowDialog

        If result = Windows.Forms.DialogResult.OK Then
            txtFile.Text = CompactString(OpenFileDialog.FileName, txtFile.ClientSize.Width, txtFile.Font, TextFormatFlags.EndEllipsis Or TextFormatFlags.PathEllipsis)
            ' The text box now holds compacted text that may contain an ellipsis, so this flag
            ' makes txtFile_Validated take the full path from the dialog instead. It has to be
            ' set before ValidateChildren, which raises that handler.
            _validateDialog = True
            ValidateChildren()
            OnOpenFileSelected(EventArgs.Empty)
        End If
        Invalidate()
        Return result
    End Function

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ShowSaveFileDialog()
    End Sub

    Public Function ShowSaveFileDialog() As DialogResult
        SaveFileDialog.AutoUpgradeEnabled = True
        SaveFileDialog.ShowHelp = False

        Dim checkfile As String = SaveFileDialog.FileName
        If String.IsNullOrEmpty(checkfile) Then checkfile = Filename
        If String.IsNullOrEmpty(checkfile) And Not String.IsNullOrEmpty(txtFile.Text) Then
            checkfile = txtFile.Text
        End If
        If Not String.IsNullOrEmpty(checkfile) Then
            SaveFileDialog.InitialDirectory = IO.Path.GetDirectoryName(checkfile) & "\"
        End If
        SaveFileDialog.FileName = checkfile

        Dim result As DialogResult = SaveFileDialog.ShowDialog
        If result = Windows.Forms.DialogResult.OK Then
            txtFile.Text = CompactString(SaveFileDialog.FileName, txtFile.ClientSize.Width, txtFile.Font, TextFormatFlags.EndEllipsis Or TextFormatFlags.PathEllipsis)
            OpenFileDialog.FileName = ""
            _validateDialog = True
            ValidateChildren()
            OnSaveFileSelected(EventArgs.Empty)
        End If
        Return result
    End Function

    Private Sub OnOpenFileSelected(ByVal e As EventArgs)
        RaiseEvent OpenFileSelected(Me, e)
    End Sub

    Private Sub OnSaveFileSelected(ByVal e As EventArgs)
        RaiseEvent SaveFileSelected(Me, e)
    End Sub

    Protected Function CompactString(ByVal text As String) As String
        Return CompactString(text, txtFile.ClientSize.Width, txtFile.Font, TextFormatFlags.EndEllipsis Or TextFormatFlags.PathEllipsis)
    End Function

    Protected Shared Function CompactString(ByVal text As String, ByVal width As Integer, ByVal font As Font, ByVal formatflags As TextFormatFlags) As String
        ' MeasureText with ModifyString writes the shortened text into the string's own
        ' buffer. The copy keeps the caller's string, and any interned string equal to it,
        ' from being altered.
        Dim newtext As String = String.Copy(text)
        ' The zero height leaves only the width to limit the text. PathEllipsis cuts from the
        ' middle of the path and EndEllipsis from the end.
        TextRenderer.MeasureText(newtext, font, New Size(width, 0), formatflags Or TextFormatFlags.ModifyString)
        Return newtext
    End Function

    Protected Sub txtFile_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFile.Enter
        ' While focused, the text box shows the full filename for editing. The compacted form
        ' returns at validation.
        If Not String.IsNullOrEmpty(Filename) Then
            txtFile.Text = Filename
        End If
    End Sub

    Private _validateDialog As Boolean
    Private Sub txtFile_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFile.Validated
        Dim newFile As String = txtFile.Text

        'Check and override from dialog output if desired.
        If _validateDialog Then
            If Not String.IsNullOrEmpty(OpenFileDialog.FileName) Then
                newFile = OpenFileDialog.FileName
            ElseIf Not String.IsNullOrEmpty(SaveFileDialog.FileName) Then
                newFile = SaveFileDialog.FileName
            End If
            ' Both names are cleared so that later typed text is not overridden by an old
            ' dialog result, and so the next dialog falls back to Filename.
            OpenFileDialog.FileName = ""
            SaveFileDialog.FileName = ""
            _validateDialog = False
        ElseIf Not String.IsNullOrEmpty(_filename) AndAlso newFile = CompactString(_filename) Then
            ' The box shows Filename shortened, as it does while unfocused, so Filename is validated.
            newFile = _filename
        End If

        'If we have gotten here, validation is successful and the text is lexically correct.
        'In any case we will have to update our value.

        Dim checkExists As Boolean = False

        checkExists = IO.File.Exists(newFile)

        ' Only paths that exist are expanded, relative to the current directory. A missing
        ' path is stored exactly as typed.
        If checkExists Then newFile = IO.Path.GetFullPath(newFile)

        txtFile.Text = CompactString(newFile)
        ' The Filename setter already raises its own Filename change and FileNameChanged, so
        ' bound listeners see Filename reported twice per validation.
        Filename = newFile
        OnPropertyChanged("Text")
        OnPropertyChanged(FIELD_FILENAME)
        UpdateExistence(newFile)
        Invalidate()
        UpdateToolTip()
    End Sub

    Private _count As Integer = 0
    Protected Sub _OnTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFile.TextChanged
        _count = _count + 1
        ' Existence is checked against the stored filename, not the typed text, so the colour
        ' only follows typing once validation updates Filename.
        UpdateExistence(_filename)
        RaiseEvent TextChanged(sender, e)
    End Sub


    Protected Sub _OnValidated(ByVal sender As Object, ByVal e As EventArgs) Handles txtFile.Validated
        RaiseEvent TextValidated(sender, e)
    End Sub

    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Protected Sub OnFileNameChanged(ByVal e As EventArgs)
        RaiseEvent FileNameChanged(Me, e)
    End Sub

    Private Sub FilePanel_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        Dim filePaths() As String
        Dim isMatch As Boolean = False
        filePaths = e.Data.GetData(DataFormats.FileDrop)
        Dim extension As String
        For Each file As String In filePaths
            extension = IO.Path.GetExtension(file)
            ' Matching is a substring test of "*" plus the extension against the whole Filter
            ' string. Example: Filter "Text|*.txt" and "notes.txt" test "*.txt", which is
            ' found. A file with no extension tests "*" and matches any filter containing an
            ' asterisk. One matching file is enough to accept the drag.
            If Filter.Contains("*" & extension) Then
                e.Effect = DragDropEffects.Copy
                isMatch = True
                Exit For
            End If
        Next
        If Not isMatch Then
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub FilePanel_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim filePaths() As String
        filePaths = e.Data.GetData(DataFormats.FileDrop)
        Dim extension As String
        For Each file As String In filePaths
            extension = IO.Path.GetExtension(file)
            ' There is no exit, so every matching file is applied in turn and the last
            ' matching file in the drop wins.
            If Filter.Contains("*" & extension) Then
                e.Effect = DragDropEffects.Move
                Me.Filename = file
                txtFile.Text = file
                ' ValidateChildren sends the dropped path through txtFile_Validated, which
                ' compacts the display, expands the path and updates the colour and tooltip.
                ValidateChildren()
                OnPropertyChanged("Text")
                OnPropertyChanged(FIELD_FILENAME)
            End If
        Next
    End Sub

    Private Sub txtFile_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtFile.DragEnter
        ' The text box covers most of the control and accepts drops itself. Its drag events
        ' are forwarded to the control's own DragEnter and DragDrop handlers, where the filter
        ' is applied.
        OnDragEnter(e)
    End Sub

    Private Sub txtFile_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtFile.DragDrop
        OnDragDrop(e)
    End Sub

    Private _acceptButton As Button
    Private _cancelButton As Button

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            ' Return and Escape are reported as unhandled without calling the base, so parent
            ' command-key handling never sees them from inside this control.
            Case Keys.Return
                Return False
            Case Keys.Escape
                Return False
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub txtFile_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFile.MouseHover
        UpdateToolTip()
    End Sub

    Private _originalForeColor As Color
    ''' <summary>
    ''' Updates the forecolor of the textbox to red if the specified file does not exist.
    ''' Effective only if CheckPath is enabled.
    ''' </summary>
    Private Sub UpdateExistence(ByVal filename As String)
        If Not CheckPath Then Exit Sub

        Dim checkExists As Boolean = False
        checkExists = IO.File.Exists(filename)
        If Not checkExists Then
            ' The control's ForeColor is saved the first time a file is missing, with
            ' Color.Empty meaning not yet saved, and it is restored once a file exists. If no
            ' file was ever missing, the colour is left alone.
            If _originalForeColor = Color.Empty Then _originalForeColor = ForeColor
            txtFile.ForeColor = Color.Red
        ElseIf _originalForeColor <> Color.Empty Then
            txtFile.ForeColor = _originalForeColor
        End If

    End Sub

    ''' <summary>
    ''' The tooltip shows the full Filename whenever the text box shows a compacted or edited
    ''' form of it. A missing file replaces that with a not-found message.
    ''' </summary>
    Private Sub UpdateToolTip()
        Const NEWLINE As String = vbNewLine
        Dim TooltipText As String = ""
        'If the text box text is different from the filename, show the filename as it is.
        If txtFile.Text <> Filename Then TooltipText = Filename
        'Check the path if checkpath is enabled and the file does not exist.
        If CheckPath AndAlso Not String.IsNullOrEmpty(Filename) Then
            If Not IO.File.Exists(Filename) Then
                TooltipText = "File not found: " & NEWLINE & Filename
            End If
        End If
        'Set the tooltip's value
        ToolTip1.SetToolTip(Me.txtFile, T(TooltipText))
    End Sub

    ''' <summary>
    ''' The save button sits at the right edge less Padding.Right, the open button sits to its
    ''' left, and the text box fills what remains. Example: Width 260, Padding.Right 0 and
    ''' 22-pixel buttons put save at 238 and open at 216, and give a text box starting at 0 a
    ''' width of 216.
    ''' </summary>
    Public Sub UpdateLayout()
        btnSave.Visible = _saveFileButtonVisible
        btnOpen.Visible = _openFileButtonVisible

        If _openFileButtonVisible And _saveFileButtonVisible Then
            btnSave.Left = Width - Padding.Right - btnSave.Width
            btnOpen.Left = btnSave.Left - btnOpen.Width
            txtFile.Width = btnOpen.Left - txtFile.Left
        ElseIf Not _openFileButtonVisible And _saveFileButtonVisible Then
            btnSave.Left = Width - Padding.Right - btnSave.Width
            txtFile.Width = btnSave.Left - txtFile.Left
        ElseIf _openFileButtonVisible And Not _saveFileButtonVisible Then
            btnOpen.Left = Width - Padding.Right - btnOpen.Width
            txtFile.Width = btnOpen.Left - txtFile.Left
        ElseIf Not _openFileButtonVisible And Not _saveFileButtonVisible Then
            txtFile.Width = (Width - Padding.Right) - txtFile.Left
        End If
    End Sub


End Class
