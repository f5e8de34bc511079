' Wraps a text box and a folder browser dialog so that a folder path can be typed, picked from the
' dialog or dropped from the file system. The full path lives in the Folder property, while the
' text box shows a copy shortened with path ellipsis to fit its width, and shows the full path
' again while it has focus. When the text box is validated, the text is turned back into the full
' path, normalized if the directory exists, stored in Folder, and colored red when the folder is
' missing. The open button and drag-and-drop both end in validation, so changes reach
' PropertyChanged and FolderChanged listeners through the same path.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.IO
Imports ELLARIO.Utility.Extensions

''' <summary>
''' Provides a user control that allows entering and selecting of a folder.
''' </summary>
Public Class FolderBox : Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Designer category name shared by the folder-related properties below.
    ''' </summary>
    Private Const CATEGORY As String = "Folder"

#Region "Events"
    ''' <summary>
    ''' Raised from the text box's TextChanged handler, with the text box rather than this control
    ''' as sender.
    ''' </summary>
    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event TextValidated(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised by OnPropertyChanged; some changes raise it more than once, because validation
    ''' notifies both directly and through the Folder setter.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Raised only after the dialog returned OK and the selection has been validated.
    ''' </summary>
    Public Event OpenFolderSelected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FolderChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

    ''' <summary>
    ''' Created on first read of FolderBrowserDialog; setting it to Nothing makes the next read
    ''' create a fresh dialog.
    ''' </summary>
    Private _folderBrowserDialog As FolderBrowserDialog
    <Browsable(False)> _
    Public Property FolderBrowserDialog() As FolderBrowserDialog
        Get
            If _folderBrowserDialog Is Nothing Then
                _folderBrowserDialog = New FolderBrowserDialog
            End If
            Return _folderBrowserDialog
        End Get
        Set(ByVal value As FolderBrowserDialog)
            _folderBrowserDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set the folder associated with the FolderBox.
    ''' </summary>
    <Browsable(True)> _
    <Bindable(True)> _
    <Description("The path of the selected folder or initial folder.")> _
    <DefaultValue("")> _
    <Category(FolderBox.CATEGORY)> _
    Public Property Folder() As String
        Get
            Return _folder
        End Get
        Set(ByVal value As String)
            ' A Nothing value is stored but leaves the text box unchanged, while both change
            ' notifications are still raised.
            _folder = value
            If value IsNot Nothing Then
                ' Only the compacted form is displayed; the full path is kept in _folder and
                ' restored on Enter and on validation.
                txtFolder.Text = Me.CompactString(value)
            End If
            OnPropertyChanged(FIELD_FOLDER)
            OnFolderChanged(EventArgs.Empty)
        End Set
    End Property
    Private _folder As String = ""
    Private Const FIELD_FOLDER As String = "Folder"

    ''' <summary>
    ''' Get or set the textbox's background color.
    ''' </summary>
    <Category(CATEGORY)> _
    <DefaultValue(GetType(System.Drawing.Color), "Window")> _
    Public Property TextBackColor() As System.Drawing.Color
        Get
            Return txtFolder.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Stored only on the text box, so the getter reads it back from there.
            txtFolder.BackColor = value
            OnPropertyChanged("TextBackColor")
        End Set
    End Property

    ''' <summary>
    ''' Returns the textbox
    ''' </summary>
    Public ReadOnly Property TextBox() As TextBox
        Get
            Return txtFolder
        End Get
    End Property

    ''' <summary>
    ''' When False, UpdateExistence and UpdateToolTip skip the missing-folder checks; the stored
    ''' path itself is not affected.
    ''' </summary>
    Private _checkPath As Boolean = True
    ''' <summary>
    ''' Get or set the type of path checking performed.
    ''' Does not change the text the user enters unless there are other properties set. Only changes the display text.
    ''' </summary>
    <Browsable(True)> _
    <Bindable(True)> _
    <Category(CATEGORY)> _
    <DefaultValue(True)> _
    <Description("Get or set the type of path checking performed.")> _
    Public Property CheckPath() As Boolean
        Get
            Return _checkPath
        End Get
        Set(ByVal value As Boolean)
            _checkPath = value
            OnPropertyChanged("CheckPath")
        End Set
    End Property

    ''' <summary>
    ''' Returns the OpenFolderButton object.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property OpenFolderButton() As System.Windows.Forms.Button
        Get
            Return btnOpen
        End Get
    End Property
    Private _openFolderButtonVisible As Boolean = True
    ''' <summary>
    ''' Gets or sets the visibility of the OpenFolderButton. 
    ''' </summary>
    <Browsable(True)> _
    <Bindable(True)> _
    <Category(CATEGORY)> _
    <DefaultValue(True)> _
    <Description("Gets or sets the visibility of the OpenFolderButton. ")> _
    Public Property OpenFolderButtonVisible() As Boolean
        Get
            Return _openFolderButtonVisible
        End Get
        Set(ByVal value As Boolean)
            _openFolderButtonVisible = value
            ' Shows or hides the button and, when it is shown, recomputes the text box width.
            UpdateLayout()
        End Set
    End Property


    ''' <summary>
    ''' Get or set the text of the folder entry box.
    ''' This does not auto-compact the text within the textbox. To auto-compact the text, use the Folder property.
    ''' </summary>
    <Browsable(True)> _
    <Bindable(True)> _
    <Category(CATEGORY)> _
    <Description("Get or set the text of the folder entry box. This does not auto-compact the text within the textbox. To auto-compact the text, use the Folder property.")> _
    Overrides Property Text() As String
        Get
            Return txtFolder.Text
        End Get
        Set(ByVal value As String)
            ' Writes the text without compacting it and without updating Folder.
            txtFolder.Text = value
            ' Guards against re-entry if a PropertyChanged listener, such as a binding, sets Text
            ' again while the notification is in progress.
            If Not _updatingText Then
                _updatingText = True
                OnPropertyChanged("Text")
                _updatingText = False
            End If
        End Set
    End Property
    Private _updatingText As Boolean
    Private _helpfulText As String = ""

    <Description("Gets or sets the cue banner text, the gray text when nothing has been entered.")> _
    <Bindable(True)> _
    <Browsable(True)> _
    <DefaultValue("")> _
    <Category("Appearance")> _
    Public Property HelpfulText() As String
        Get
            Return _helpfulText
        End Get
        Set(ByVal value As String)
            _helpfulText = value
            ' Passed through to the inner text box, which draws the cue text.
            txtFolder.HelpfulText = value
            OnPropertyChanged("HelpfulText")
        End Set
    End Property

    Private _allowDrop As Boolean = True
    <DefaultValue(True)> _
    Overrides Property AllowDrop() As Boolean
        Get
            Return _allowDrop
        End Get
        Set(ByVal value As Boolean)
            _allowDrop = value
            ' The value is kept in a field and also passed to the base control, so the getter
            ' reflects the last value set here.
            MyBase.AllowDrop = value
        End Set
    End Property

    ''' <summary>
    ''' Initializes the FolderBox instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Both buttons show only the open icon, with their captions cleared.
        btnOpen.Image = ELLARIO.Graphics.Resources.Icons16.Open
        btnSelectFolder.Image = ELLARIO.Graphics.Resources.Icons16.Open
        btnOpen.Text = ""
        btnSelectFolder.Text = ""

        btnOpen.Visible = _openFolderButtonVisible
        UpdateLayout()

        ' The control usually has no parent yet while it is being constructed, so this lookup may
        ' find nothing; the Enter and Leave handlers repeat it.
        Dim form As Form = FindForm()

        If form IsNot Nothing Then
            ' DirectCast requires the form's AcceptButton and CancelButton to be Button instances
            ' or Nothing.
            _acceptButton = DirectCast(form.AcceptButton, Button)
            _cancelButton = DirectCast(form.CancelButton, Button)
        End If

        ' While the text box has focus, the form's accept and cancel buttons are removed, so Enter
        ' and Escape typed in the box do not close the form; Leave puts back the buttons saved
        ' here.
        AddHandler txtFolder.Enter, _
            Sub(o, args)
                ' These lambdas capture and reuse the constructor's local form variable, so each
                ' handler first looks up the current form again.
                form = FindForm()
                If form Is Nothing AndAlso TypeOf (o) Is Control Then
                    form = DirectCast(o, Control).FindForm
                End If
                If form IsNot Nothing Then
                    _acceptButton = DirectCast(form.AcceptButton, Button)
                    _cancelButton = DirectCast(form.CancelButton, Button)
                    form.AcceptButton = Nothing
                    form.CancelButton = Nothing
                End If
            End Sub
        AddHandler txtFolder.Leave, _
            Sub(o, args)
                form = FindForm()
                If form Is Nothing AndAlso TypeOf (o) Is Control Then
                    form = DirectCast(o, Control).FindForm
                End If
                If form IsNot Nothing Then
                    form.AcceptButton = _acceptButton
                    form.CancelButton = _cancelButton
                End If
            End Sub
    End Sub

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        ' Show the open file dialog when the user clicks the Open file button
        ShowOpenFolderDialog()
    End Sub

#Region "File Open Dialog"
    ''' <summary>
    ''' Shows the open folder dialog.
    ''' </summary>
    Public Function ShowOpenFolderDialog() As DialogResult
        ' Show the folder browser dialog
        Dim _folder As String = FolderBrowserDialog.SelectedPath
        ' The initial dialog path is taken from the dialog's last selection, then the stored
        ' Folder field (Me._folder, not the local of the same name), then the raw text box text.
        If String.IsNullOrEmpty(_folder) Then
            _folder = Me._folder
        End If
        If String.IsNullOrEmpty(_folder) And Not String.IsNullOrEmpty(txtFolder.Text) Then
            _folder = txtFolder.Text
        End If
        FolderBrowserDialog.SelectedPath = _folder
        Me.Invalidate()
        ' Return dialog result
        Dim dr As DialogResult
        dr = FolderBrowserDialog.ShowDialog
        If dr = Windows.Forms.DialogResult.OK Then
            ' The text box only gets the compacted selection; the full path is taken back from the
            ' dialog during validation.
            txtFolder.Text = CompactString(FolderBrowserDialog.SelectedPath, txtFolder.ClientSize.Width, txtFolder.Font, TextFormatFlags.EndEllipsis Or TextFormatFlags.PathEllipsis)
            ' This flag tells txtFolder_Validated to take the path from the dialog instead of from
            ' the shortened display text.
            _validateDialog = True
            ' Forces validation of the children, so txtFolder_Validated stores the selection in
            ' Folder before OpenFolderSelected is raised.
            ValidateChildren()
            OnOpenFolderSelected(EventArgs.Empty)
        End If
        Me.Invalidate()

        Return dr
    End Function
    Private _validateDialog As Boolean
#End Region

#Region "Events"
    Private Sub OnOpenFolderSelected(ByVal e As EventArgs)
        RaiseEvent OpenFolderSelected(Me, e)
    End Sub
#End Region

#Region "Overrides"
#Region "Text Changes"
    Protected Function CompactString(ByVal text As String) As String
        Return CompactString(text, txtFolder.ClientSize.Width, txtFolder.Font, TextFormatFlags.EndEllipsis Or TextFormatFlags.PathEllipsis)
    End Function
    Protected Shared Function CompactString(ByVal text As String, ByVal width As Integer, ByVal font As Font, ByVal formatflags As TextFormatFlags) As String
        ' MeasureText with ModifyString rewrites the string it is given in place, so it works on a
        ' copy and the caller's string stays unchanged.
        Dim newtext As String = String.Copy(text)
        ' Height 0 limits only the width, and PathEllipsis removes characters from the middle of
        ' the path so the last folder name stays visible.
        TextRenderer.MeasureText(newtext, font, New Size(width, 0), formatflags Or TextFormatFlags.ModifyString)
        Return newtext
    End Function

    ''' <summary>
    ''' On focus, the compacted display is replaced by the full stored path for editing.
    ''' </summary>
    Protected Sub txtFolder_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles txtFolder.Enter
        If Not String.IsNullOrEmpty(Folder) Then
            txtFolder.Text = Folder
        End If
    End Sub

    Private Sub txtFolder_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles txtFolder.Validated
        Dim _text As String = txtFolder.Text
        ' The dialog's SelectedPath is cleared after use, so the next ShowOpenFolderDialog call
        ' starts from Folder instead of an old selection.
        If _validateDialog Then
            If Not String.IsNullOrEmpty(FolderBrowserDialog.SelectedPath) Then
                _text = FolderBrowserDialog.SelectedPath
            End If
            FolderBrowserDialog.SelectedPath = ""
            _validateDialog = False
        ElseIf Not String.IsNullOrEmpty(_folder) AndAlso _text = Me.CompactString(_folder) Then
            ' The box shows Folder shortened, as it does while unfocused, so Folder is validated.
            _text = _folder
        End If
        Dim success As Boolean = False
        ' For an existing directory the path is normalized; a relative entry such as "..\data" is
        ' resolved against the process's current directory.
        success = Directory.Exists(_text)
        If success Then
            _text = Path.GetFullPath(_text)
        End If

        ' The box shows the compacted path while Folder keeps the full one; the Folder setter
        ' compacts again and raises FolderChanged.
        txtFolder.Text = Me.CompactString(_text)
        Folder = _text

        OnPropertyChanged("Text")
        OnPropertyChanged(FIELD_FOLDER)

        ' Colors the text from the validated path, which may differ from the stored Folder when it
        ' was Nothing.
        UpdateExistence(_text)

        Invalidate()
        UpdateToolTip()
    End Sub
#End Region

    Private _count As Integer = 0
    Protected Sub _OnTextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFolder.TextChanged
        ' This counter is only incremented.
        _count += 1
        ' Checks the stored folder rather than the typed text, so the color changes while typing
        ' only if Folder changed.
        UpdateExistence(_folder)
        RaiseEvent TextChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Handles the same Validated event as txtFolder_Validated and only forwards it as
    ''' TextValidated.
    ''' </summary>
    Protected Sub _OnValidated(ByVal sender As Object, ByVal e As EventArgs) Handles txtFolder.Validated
        RaiseEvent TextValidated(sender, e)
    End Sub

    ''' <summary>
    ''' Raises the PropertyChanged event.
    ''' </summary>
    ''' <param name="name">The name of the property changed.</param>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' Raises the FolderChanged event.
    ''' </summary>
    Protected Sub OnFolderChanged(ByVal e As EventArgs)
        RaiseEvent FolderChanged(Me, e)
    End Sub
#End Region

#Region "Drag Events"
    ''' <summary>
    ''' Handles the FolderBox's DragEnter event, occurs under normal circumstances.
    ''' Checks that the drop includes files, and that at least one of them is an existing folder.
    ''' </summary>
    ''' <param name="sender">Event sender</param>
    ''' <param name="e">DragEventArgs instance with specific data</param>
    Private Sub FolderPanel_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Only file-system drops are considered; Copy is offered if at least one dropped path is
        ' an existing directory.
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        Dim success As Boolean = False
        Dim _files() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
        Dim _file As String
        For Each _file In _files
            If Directory.Exists(_file) Then
                e.Effect = DragDropEffects.Copy
                success = True
                Exit For
            End If
        Next
        If Not success Then e.Effect = DragDropEffects.None
    End Sub
    Private Sub FolderPanel_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim _files() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
        Dim _file As String
        ' Each existing directory in the drop is applied in turn, so the last one wins: dropping a
        ' folder, a file and then a second folder leaves Folder set to the second folder.
        For Each _file In _files
            If Directory.Exists(_file) Then
                e.Effect = DragDropEffects.Move
                Folder = _file
                txtFolder.Text = _file
                ' The full path is already in the text box, so validation stores it unchanged, or
                ' normalized, and compacts the display.
                Me.ValidateChildren()
                OnPropertyChanged("Text")
                OnPropertyChanged(FIELD_FOLDER)
            End If
        Next

    End Sub

    Private Sub txtFolder_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtFolder.DragEnter
        ' Text box drag events are re-raised on this control, so the handlers above serve drops on
        ' either surface.
        OnDragEnter(e)
    End Sub
    ''' <summary>
    ''' Handles the text box's DragDrop event by passing it on to the FolderBox's own DragDrop handling.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub txtFolder_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtFolder.DragDrop
        OnDragDrop(e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Enter and Escape are reported as not handled here, so these keys go on to normal
        ' processing instead of the base command key handling.
        Select Case keyData
            Case Keys.Escape
                Return False
            Case Keys.Enter
                Return False
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub txtFolder_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles txtFolder.MouseHover
        UpdateToolTip()
    End Sub
#End Region

    Private _originalForeColor As Color
    Private Sub UpdateExistence(ByVal folder As String)
        If Not CheckPath Then Exit Sub
        Dim success As Boolean = False
        success = Directory.Exists(folder)
        If Not success Then
            ' Color.Empty marks that no color is saved yet; the control's own ForeColor is saved
            ' once, before the first switch to red.
            If _originalForeColor = Color.Empty Then
                _originalForeColor = Me.ForeColor
            End If
            txtFolder.ForeColor = Color.Red
        ElseIf _originalForeColor <> Color.Empty Then
            txtFolder.ForeColor = _originalForeColor
        End If

    End Sub
    ''' <summary>
    ''' Updates the tooltip
    ''' </summary>
    Private Sub UpdateToolTip()
        Dim tooltip As String = ""

        ' When the box shows a compacted path, the tooltip shows the full Folder.
        If txtFolder.Text <> Folder Then
            tooltip = Folder
        End If
        ' A missing folder replaces that with a not-found message; the result is passed through
        ' the T extension before being set.
        If CheckPath AndAlso Not String.IsNullOrEmpty(Folder) AndAlso Not Directory.Exists(Folder) Then
            tooltip = "Folder not found: \n" + Folder
        End If
        ToolTip1.SetToolTip(txtFolder, tooltip.T())
    End Sub
    ''' <summary>
    ''' Increases the size of the text box to fill up the space the open folder button isn't filling.
    ''' </summary>
    Public Sub UpdateLayout()
        btnOpen.Visible = _openFolderButtonVisible
        If _openFolderButtonVisible Then
            ' Right-aligns the button inside the padding and stretches the text box up to it: with
            ' Width 300, Padding.Right 3 and a 24-wide button, Left is 273, and a box starting at
            ' 3 with no right padding becomes 270 wide.
            btnOpen.Left = (Me.Width - Me.Padding.Right) - btnOpen.Width
            txtFolder.Width = (btnOpen.Left - txtFolder.Left) - txtFolder.Padding.Right
        End If
    End Sub

    ''' <summary>
    ''' Hold the form's buttons that were removed when the text box got focus, for restoring on
    ''' Leave.
    ''' </summary>
    Private _acceptButton, _cancelButton As Button

End Class
