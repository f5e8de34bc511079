Imports System.IO
Imports ELLARIO.Utility.WinForms

''' <summary>
''' Tests FileBox and FolderBox through their text box, through simulated drag and drop, and through
''' real file dialogs answered by Ui.AnswerDialog.
''' </summary>
Public Class PathBoxTests

    ''' <summary>
    ''' Exposes the drop a user makes onto the control.
    ''' </summary>
    Private Class DropFileBox
        Inherits FileBox
        ''' <summary>
        ''' Wraps the paths in a FileDrop data object and runs DragEnter and then DragDrop in that
        ''' order; the drop only happens if DragEnter accepted it by setting Effect.
        ''' </summary>
        Public Sub Drop(ByVal ParamArray paths() As String)
            Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
            OnDragEnter(e)
            If e.Effect <> DragDropEffects.None Then OnDragDrop(e)
        End Sub
    End Class

    ''' <summary>
    ''' The same drop helper, for FolderBox.
    ''' </summary>
    Private Class DropFolderBox
        Inherits FolderBox
        Public Sub Drop(ByVal ParamArray paths() As String)
            Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
            OnDragEnter(e)
            If e.Effect <> DragDropEffects.None Then OnDragDrop(e)
        End Sub
    End Class

    <Fact>
    Public Sub FileBox_TypedDroppedAndPickedFiles_MissingShownRed_HintWhileEmpty()
        ' A unique temp folder holding two real files: a .txt that matches the box's filter and a
        ' .bin that does not.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fb-" & Guid.NewGuid().ToString("N"))).FullName
        Dim textFile = Path.Combine(dir, "notes.txt")
        File.WriteAllText(textFile, "x")
        Dim dataFile = Path.Combine(dir, "data.bin")
        File.WriteAllText(dataFile, "x")
        Ui.Run(
            Sub(form)
                Dim box As New DropFileBox With {.Width = 400, .Filter = "Text|*.txt"}
                Dim plain As New DropFileBox With {.Top = 40, .Width = 400, .HelpfulText = "Choose a file"}
                form.Controls.Add(box)
                form.Controls.Add(plain)
                Ui.Pump(100)
                ' plain shows its hint while empty and box has none, so plain must have clearly
                ' more dark pixels; the margin of 20 absorbs small drawing differences.
                Assert.True(Ui.InkPixels(plain.TextBox) > Ui.InkPixels(box.TextBox) + 20, "hint text not drawn")

                ' A path that does not exist is still taken as Filename but is drawn in red.
                box.TextBox.Text = Path.Combine(dir, "missing.txt")
                ' ValidateChildren makes the box take the typed text.
                box.ValidateChildren()
                Assert.Equal(Path.Combine(dir, "missing.txt"), box.Filename)
                Assert.Equal(Color.Red, box.TextBox.ForeColor)

                box.TextBox.Text = textFile
                box.ValidateChildren()
                Assert.Equal(textFile, box.Filename)
                Assert.NotEqual(Color.Red, box.TextBox.ForeColor)

                ' A dropped file outside the .txt filter is refused, so Filename keeps its earlier
                ' value.
                box.Drop(dataFile)
                Assert.Equal(textFile, box.Filename)
                box.Filename = ""
                ' Of several dropped files, the one that matches the filter is taken.
                box.Drop(dataFile, textFile)
                Assert.Equal(textFile, box.Filename)

                ' The answer is scheduled before the modal dialog opens, and its timer fires
                ' inside the dialog's message loop; a typed name is accepted even though it does
                ' not match the filter.
                Ui.AnswerDialog("Open", dataFile)
                Assert.Equal(DialogResult.OK, box.ShowOpenFileDialog())
                Assert.Equal(dataFile, box.Filename)

                ' The save dialog shows the same types, and its file wins over an open dialog left behind.
                Assert.Equal("Text|*.txt", box.SaveFileDialog.Filter)
                Dim saved = Path.Combine(dir, "saved.txt")
                ' Cancelling returns without choosing a file, so the Filename after the save must
                ' come from the save dialog.
                Ui.AnswerDialog("Cancel")
                box.ShowOpenFileDialog()
                Ui.AnswerDialog("Save", saved)
                Assert.Equal(DialogResult.OK, box.ShowSaveFileDialog())
                Assert.Equal(saved, box.Filename)
            End Sub)
    End Sub

    <Fact>
    Public Sub FolderBox_TypedDroppedAndPickedFolders_MissingShownRed()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fo-" & Guid.NewGuid().ToString("N"))).FullName
        Ui.Run(
            Sub(form)
                Dim box As New DropFolderBox With {.Width = 400, .HelpfulText = "Choose a folder"}
                form.Controls.Add(box)
                Ui.Pump(100)
                ' Dark pixels are counted with the hint shown, then again after HelpfulText is
                ' cleared.
                Dim withHint = Ui.InkPixels(box.TextBox)
                box.HelpfulText = ""
                Ui.Pump(50)
                Assert.True(withHint > Ui.InkPixels(box.TextBox) + 20, "hint text not drawn")

                box.TextBox.Text = dir
                ' The OK click confirms the folder typed into the box, which must become Folder.
                Ui.AnswerDialog("OK")
                Assert.Equal(DialogResult.OK, box.ShowOpenFolderDialog())
                Assert.Equal(dir, box.Folder)

                box.TextBox.Text = Path.Combine(dir, "missing")
                box.ValidateChildren()
                Assert.Equal(Color.Red, box.TextBox.ForeColor)

                ' A dropped folder that does not exist is still taken as Folder.
                box.Drop(Path.Combine(dir, "missing"))
                Assert.Equal(Path.Combine(dir, "missing"), box.Folder)
                box.Drop(dir)
                Assert.Equal(dir, box.Folder)
                ' Dropping an existing folder removes the red.
                Assert.NotEqual(Color.Red, box.TextBox.ForeColor)
            End Sub)
    End Sub

    <Fact>
    Public Sub FileAndFolderBox_GiveBackTheFormsAcceptAndCancelButtons()
        Ui.Run(
            Sub(form)
                Dim ok As New Button(), cancel As New Button()
                Dim fileBox As New FileBox With {.Width = 300}
                Dim folderBox As New FolderBox With {.Top = 40, .Width = 300}
                Dim other As New TextBox With {.Top = 80}
                form.Controls.AddRange(New Control() {ok, cancel, fileBox, folderBox, other})
                form.AcceptButton = ok
                form.CancelButton = cancel
                ' While either box's text box has focus, the form's AcceptButton must be cleared;
                ' moving focus elsewhere must bring back both the accept and cancel buttons.
                For Each box In New Control() {fileBox.TextBox, folderBox.TextBox}
                    box.Focus()
                    Ui.Pump(30)
                    Assert.Null(form.AcceptButton)
                    other.Focus()
                    Ui.Pump(30)
                    Assert.Same(ok, form.AcceptButton)
                    Assert.Same(cancel, form.CancelButton)
                Next
            End Sub)
    End Sub

End Class
