' Shows the log events of a named NLog DataGridViewTarget in a grid, bound through a BindingSource
' that the level menu filters with a built filter expression. When one row is selected, its event
' is rendered with the target's layout into the text box, and _selectedIndex records which row
' that was. New rows take the selection and scroll into view, so the newest event stays visible. A
' close by the user only hides the window, so events keep filling the grid, while Close() also
' saves the form settings. Export and email are handed to the target and to Log.
Imports System.Runtime.CompilerServices
Imports CALVEREX.FirmwareProgrammer.Logging
Imports NLog
Imports NLog.Conditions
Imports NLog.Layouts
Imports NLog.Targets
Imports ELLARIO.Utility.WinForms.Settings
Imports System.Text
Imports System.IO
Imports System.Windows.Forms

Public Class DataGridViewTargetView
    Inherits CALVEREX.FirmwareProgrammer.Views.ToolWindow

#Region " Constants "

    Private Const TAB_TITLE As String = "Application Log"

#End Region

#Region " Fields "

    Dim _target As DataGridViewTarget
    ' Needed to store selected vs current row as selected row moves when rows are added
    Dim _selectedIndex As Integer
#End Region

#Region " Properties "

    Dim _renderedText As String
    Public Property RenderedText() As String
        Get
            Return _renderedText
        End Get
        Set(ByVal value As String)
            _renderedText = value
            txt.Text = value
        End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = CompanyInfo.Company.Icon

        Me.Text = TAB_TITLE

        ' The target must already be registered in the logging configuration under this name,
        ' since its BindingSource is read on the next line.
        Me._target = Log.FindTargetByName(Of DataGridViewTarget)(Constants.ObjectNames.DataGridViewLogTarget)
        Me.bnd.DataSource = _target.BindingSource
        Me.dgv.DataSource = bnd

        ' Both calls act on the bound grid columns and binding source, so they come after the data
        ' source is set.
        Me.SetUpGridColumns()
        Me.UpdateLevelFilter()

        Me.Visible = False
    End Sub

#End Region

#Region " Show / Close "

    Private Sub DataGridViewTargetView_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        FormSettingsManager.ApplySettings(Me)
    End Sub

    ''' <summary>
    ''' On display, select the last row and scroll to it; an empty grid returns early because there
    ''' is no last row to select.
    ''' </summary>
    Private Sub dgv_Show() Handles Me.Shown
        Me.DeselectAllRows()
        If Me.dgv.Rows.Count = 0 Then Return
        Me.dgv.FirstDisplayedScrollingRowIndex = Me.dgv.Rows.Count - 1
        Me.dgv.Rows(Me.dgv.Rows.Count - 1).Selected = True
    End Sub

    ''' <summary>
    ''' Only closes started by the user are cancelled and turned into a hide; other close reasons go
    ''' ahead.
    ''' </summary>
    Private Sub DataGridViewTargetView_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Shadows means only calls made through this type save settings after closing.
    ''' </summary>
    Public Shadows Sub Close()
        MyBase.Close()
        FormSettingsManager.SaveSettings(Me)
    End Sub

#End Region

#Region " Methods "

    Private Sub DeselectAllRows()
        For Each row As DataGridViewRow In Me.dgv.SelectedRows
            row.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Reads the row at the stored _selectedIndex rather than the grid's current row, and returns
    ''' an empty string when the row carries no LogEventInfo.
    ''' </summary>
    Public Function RenderSelectedItem() As String
        ' Get the selected log event.
        Dim selectedItem = Me.dgv.Rows(Me._selectedIndex).DataBoundItem

        ' The selected item may be of type [LogEventDataRow], or [DataRowView].
        Dim logEventDataRow As LogEventDataRow = TryCast(selectedItem, LogEventDataRow)

        ' When the rows come through a view, the bound item is a DataRowView, so its underlying
        ' Row is cast back.
        If logEventDataRow Is Nothing Then
            ' The item is not of type [LogEventDataRow] - maybe it is a [DataRowView].

            ' Get the [DataRowView].
            Dim dataRowView As DataRowView = TryCast(selectedItem, DataRowView)

            ' Get the log event from the [DataRowView] - convert back to a [LogEventDataRow].
            logEventDataRow = CType(dataRowView.Row, LogEventDataRow)
        End If

        ' Get [LogEventInfo] instance.
        Dim logEventInfo As LogEventInfo = logEventDataRow.LogEventInfo

        If logEventInfo Is Nothing Then
            Return ""
        End If

        ' Render the text.
        Return Me._target.Layout.Render(logEventInfo)
    End Function

    Public Function GetDataGrid() As DataGridView
        Return dgv
    End Function

    ''' <summary>
    ''' Hides every column and then shows three by name; each name must match a bound column, or the
    ''' lookup returns Nothing.
    ''' </summary>
    Private Sub SetUpGridColumns()
        For Each col As DataGridViewColumn In dgv.Columns
            col.Visible = False
        Next
        dgv.Columns("TimeStamp").Visible = True
        dgv.Columns("Level").Visible = True
        dgv.Columns("FormattedMessage").Visible = True
    End Sub

#End Region

#Region " Events Handlers "

    Private Sub LevelFilter_OnClick(sender As System.Object, e As System.EventArgs) Handles mnuLevelFilter_Fatal.Click, _
        mnuLevelFilter_Error.Click, mnuLevelFilter_Warn.Click, mnuLevelFilter_Info.Click, mnuLevelFilter_Debug.Click, _
        mnuLevelFilter_Trace.Click
        Me.UpdateLevelFilter()
    End Sub

#End Region

#Region " Support methods "

    ''' <summary>
    ''' Each checked menu item adds one clause built from its text. For example, with Error and Warn
    ''' checked the filter is "Convert(Level, 'System.String') = 'Error' OR Convert(Level,
    ''' 'System.String') = 'Warn'". With nothing checked the filter is empty, so no rows are
    ''' filtered out.
    ''' </summary>
    Private Sub UpdateLevelFilter()
        Dim filterTemplate As String = "Convert(Level, 'System.String') = '{0}'"
        Dim filter As New StringBuilder

        For Each item As System.Windows.Forms.ToolStripItem In Me.mnuLevelFilters.DropDownItems
            Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            ' Separators and other non-menu items in the drop-down are skipped.
            If menuItem Is Nothing Then
                Continue For
            End If
            If menuItem.Checked Then
                If filter.Length > 0 Then
                    filter.Append(" OR ")
                End If
                filter.Append(String.Format(filterTemplate, menuItem.Text))
            End If
        Next

        Me.bnd.Filter = filter.ToString
    End Sub

    Private Sub dgv_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgv.CellFormatting
        ' The grid row index is looked up in the table's DefaultView, which is the list the
        ' BindingSource filters, so hidden rows don't shift the index. The range check skips
        ' indices outside the table's rows.
        Dim dt As LogEventDataTable = CType(bnd.DataSource, LogEventDataTable)

        ' If row is within datasource...
        If e.RowIndex >= 0 AndAlso e.RowIndex <= dt.Rows.Count - 1 Then
            ' ...colorize cell accordingly to log level
            Dim dr As DataRowView = dt.DefaultView.Item(e.RowIndex)
            Dim level As String = dr("Level").ToString

            Dim levelColor As Color
            ' Level strings not listed here fall through to black, the same as Debug.
            Select Case level
                Case "Fatal"
                    levelColor = Color.Red
                Case "Error"
                    levelColor = Color.Purple
                Case "Warn"
                    levelColor = Color.Orange
                Case "Info"
                    levelColor = Color.Green
                Case "Debug"
                    levelColor = Color.Black
                Case "Trace"
                    levelColor = Color.Gray
                Case Else
                    levelColor = Color.Black
            End Select

            e.CellStyle.ForeColor = levelColor
        End If
    End Sub

    Private Sub dgv_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgv.SelectionChanged
        ' Flag multiple selected rows.
        Dim commonSelectedIndex As Integer = -1
        Dim singleSelection As Boolean = True
        ' The first selected cell sets the reference row; any cell in another row marks a
        ' multi-row selection and stops the scan.
        For Each cell As DataGridViewCell In Me.dgv.SelectedCells
            If commonSelectedIndex = -1 Then
                commonSelectedIndex = cell.RowIndex
            End If

            If cell.RowIndex <> commonSelectedIndex Then
                singleSelection = False : Exit For
            End If
        Next

        ' If multiple selected rows then do not try to set the text.
        If singleSelection And commonSelectedIndex > -1 Then
            Me._selectedIndex = commonSelectedIndex
            Me.txt.Text = Me.RenderSelectedItem
        End If
    End Sub

    ''' <summary>
    ''' Only the first row of each added batch is selected and scrolled to; selecting it raises
    ''' SelectionChanged, which renders that event.
    ''' </summary>
    Private Sub dgv_RowsAdded(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgv.RowsAdded
        Me.DeselectAllRows()

        Me.dgv.Rows(e.RowIndex).Selected = True
        Me.dgv.FirstDisplayedScrollingRowIndex = e.RowIndex
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As System.EventArgs) Handles mnuExport.Click
        ' Static keeps the last export directory between clicks. On first use it is taken from the
        ' main form's current file path.
        Static CurrentDirectory As String = ""
        Using sfd As New SaveFileDialog
            sfd.Filter = "XML file (*.xml)|*.xml"

            ' Set the current directory based on the directory of the currently loaded file.
            If CurrentDirectory = "" = True Then CurrentDirectory = Path.GetDirectoryName(My.Forms.frmMain.GetCurrentFilePath(False))

            ' Suggests a fixed file name inside the remembered directory.
            sfd.FileName = Path.Combine(CurrentDirectory, "Firmware Programmer Log.xml")
            sfd.DefaultExt = "xml"
            sfd.OverwritePrompt = True

            If sfd.ShowDialog = DialogResult.OK Then
                ' Remembers the chosen folder so the next export starts there.
                CurrentDirectory = Path.GetDirectoryName(sfd.FileName)
                Me._target.Export(sfd.FileName)
            End If
        End Using
    End Sub

    Private Sub mnuEmail_Click(sender As System.Object, e As System.EventArgs) Handles mnuEmail.Click
        Log.EmailLogFile()
    End Sub

#End Region

End Class
