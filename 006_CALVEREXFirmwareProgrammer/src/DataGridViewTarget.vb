' Receives NLog events, picks a row-coloring rule for each, and stores the event with that rule in
' a shared LogEventDataTable. It also queues the rendered message for the grid supplied by the
' shared view. Write chooses the rule: configured rules first, then the built-in defaults when
' enabled, then the catch-all Default. FindDataGridViewAndSendTheMessage enqueues under a lock and
' drains on the grid's UI thread, marshalling with BeginInvoke when called from another thread.
' Export writes the same table into a template read from embedded resources.
Imports System.ComponentModel
Imports System.IO
Imports NLog
Imports NLog.Config
Imports NLog.Conditions
Imports NLog.Targets

''' <summary>
''' Target to output to a DataGridView within a given Form.
''' </summary>
''' <remarks>
''' This code is based on the NLog.WindowsForms.RichTextBoxTarget class. The RichTextBox
''' was an obvious choice for a place to display log messages but if the puprose is to provide
''' a log that can be searched, filter and maybe sorted then when the existing tools are not
''' enough one must build there own data router and display it using the DataGridView.
''' </remarks>
<Target("DataGridView")> _
Public NotInheritable Class DataGridViewTarget : Inherits TargetWithLayout
    ''' <summary>
    ''' Shared by all instances. The constructor fills it in Fatal-to-Trace order, and Write
    ''' consults it only when UseDefaultRowColoringRules is True.
    ''' </summary>
    Shared _defaultDataGridViewRowColoringRules As New DataGridViewRowColoringRuleCollection
    Private _DataGridViewRowColoringRules As New DataGridViewRowColoringRuleCollection
    Private _DataGridViewWordColoringRules As New DataGridViewWordColoringRuleCollection
    ''' <summary>
    ''' Shared, so every target instance sends to the same view. The View getter creates one on
    ''' first read.
    ''' </summary>
    Private Shared _view As DataGridViewTargetView
    Private _filename As String = ""
    Private _columns As DataGridViewColumnCollection
    ''' <summary>
    ''' Shared event store that feeds the grid and Export. Each constructor call replaces it, and
    ''' BindingSource can swap it.
    ''' </summary>
    Private Shared _logEvents As LogEventDataTable


#Region "== DataGridView So Messages can be send from different thread =="

    ''' <summary>
    ''' Snapshot of one pending grid update, so the message can be applied later on the grid's
    ''' thread after Write has returned.
    ''' </summary>
    Private Class LogMessage
        Public Grid As DataGridView
        Public Message As String
        Public Rule As DataGridViewRowColoringRule
        Public Sub New(ByVal grid As DataGridView, ByVal message As String, ByVal rule As DataGridViewRowColoringRule)
            Me.Grid = grid
            Me.Message = message
            Me.Rule = rule
        End Sub
    End Class

    Private Delegate Sub DelSendTheMessageToDataGridView(ByVal dgv As DataGridView, ByVal messageText As String, ByVal rule As DataGridViewRowColoringRule)
    ''' <summary>
    ''' Pending updates. All access happens under SyncLock on the queue itself, because Write may
    ''' run on any thread while the drain runs on the UI thread.
    ''' </summary>
    Private ReadOnly _q As New Queue(Of LogMessage)

#End Region

    Public Sub New()
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Fatal", "White", "Red", FontStyle.Bold))
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Error", "Red", "Empty", FontStyle.Bold))
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Warn", "Orange", "Empty", FontStyle.Underline))
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Info", "Green", "Empty"))
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Debug", "Black", "Empty"))
        _defaultDataGridViewRowColoringRules.Add(New DataGridViewRowColoringRule("level == LogLevel.Trace", "Gray", "Empty", FontStyle.Italic))

        _logEvents = New LogEventDataTable()
        _logEvents.TableName = "LogEventDataTable"

        ' Default row text: an HH:mm:ss time, the call site, the message, and any exception's
        ' message with its stack trace. A layout set in configuration replaces it.
        Layout = "${date:format=HH\:mm\:ss} ${callsite} ${message} ${exception:format=message,stacktrace}"
    End Sub

    Public Property View() As DataGridViewTargetView
        Get
            If _view Is Nothing Then _view = New DataGridViewTargetView()
            Return _view
        End Get
        Set(ByVal value As DataGridViewTargetView)
            _view = value
        End Set
    End Property

    <RequiredParameter()> _
    Public Property ControlName As String
    Public Property FormName As String

#Region "== Destination filename and Export function =="

    Public Property Filename() As String
        Get
            Return GetFilename()
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    Private Function GetFilename() As String
        If _filename <> "" Then Return _filename

        ' The fallback sits beside the main log file. If Logging.Log.FileName is logs\app.log, the
        ' export goes to logs\Log.xml.
        Return Path.Combine(Path.GetDirectoryName(Logging.Log.FileName), "Log.xml")
    End Function

    Private Sub CreateColumns(ByVal dgv As DataGridView)
        dgv.DataSource = _logEvents
        dgv.Columns.AddRange(CType(New ArrayList(_columns).ToArray(GetType(DataGridViewColumn)), DataGridViewColumn()))
    End Sub

    Public Sub Export()
        Export(Filename)
    End Sub

    Public Sub Export(ByVal filename As String)
        Dim ds As DataSet = Nothing
        Try
            ' Reuses the table's DataSet when the table belongs to one. Otherwise the table is
            ' wrapped in a new DataSet named Log so WriteXml can emit it.
            ds = _logEvents.DataSet
            If ds Is Nothing Then
                ds = New DataSet("Log")
                ds.Tables.Add(_logEvents)
            End If

            Dim programAssembly = Reflection.Assembly.LoadFrom(Application.ExecutablePath)

            If File.Exists(filename) Then
                File.Delete(filename)
            End If

            ' The template is copied line by line. Placeholder lines are replaced by the file
            ' name, field-info XML, CSS or the table data, and template comment blocks are
            ' dropped.
            Dim str As StringReader = EmbeddedResources.GetEmbeddedStringReader(My.Resources.log_xml)

            Using sw As StreamWriter = New StreamWriter(filename)
                Dim line As String
                Dim write, skip As Boolean
                line = ""
                write = False
                skip = False
                Do While str.Peek <> -1
                    line = str.ReadLine()
                    If skip Then
                        'Clearing the skip flag at the end of a comment block
                        If line.Trim.EndsWith("-->") Then skip = False
                    Else
                        ' Placeholders are tested before the comment check. A one-line comment
                        ' such as <!-- insert data here --> is therefore replaced by data rather
                        ' than skipped.
                        If line.ToLower.Contains("<filename>") Then
                            sw.WriteLine(line.Replace("<filename>", Path.GetFileName(filename)))

                        ElseIf line.ToLower.Contains("insert field info here") Then
                            sw.WriteLine(My.Resources.log_field_info_xml)
                        ElseIf line.ToLower.Contains("insert css here") Then
                            sw.WriteLine(My.Resources.log_css)
                        ElseIf line.ToLower.Contains("insert data here") Then
                            ds.WriteXml(sw)
                        ElseIf line.Trim.StartsWith("<!--") Then
                            'Setting the skip flag if starting a comment block
                            skip = True
                        Else
                            sw.WriteLine(line)
                        End If
                    End If
                Loop
            End Using
        Catch ex As Exception
            ' Failures are logged here instead of being rethrown to the caller.
            Logging.Log.ErrorException("An error occurred while exporting the log.", ex)
        Finally
            If ds IsNot Nothing Then ds.Dispose()
        End Try
    End Sub

#End Region

#Region "== Row Coloring Rules =="

    ''' <summary>
    ''' When False, events that no configured rule matches go straight to
    ''' DataGridViewRowColoringRule.Default.
    ''' </summary>
    <DefaultValue(False)> _
    Public Property UseDefaultRowColoringRules As Boolean = False
    
    ''' <summary>
    ''' Filled from the target's row-coloring child elements in the NLog configuration, and list
    ''' order is match priority.
    ''' </summary>
    <ArrayParameter(GetType(DataGridViewRowColoringRule), "row-coloring")> _
    Public ReadOnly Property RowColoringRules() As DataGridViewRowColoringRuleCollection
        Get
            Return _DataGridViewRowColoringRules
        End Get
    End Property

    <ArrayParameter(GetType(DataGridViewWordColoringRule), "word-coloring")> _
    Public ReadOnly Property WordColoringRules() As DataGridViewWordColoringRuleCollection
        Get
            Return _DataGridViewWordColoringRules
        End Get
    End Property

#End Region

#Region "== The Write Method and Helpers =="

    Protected Overrides Sub Write(ByVal logEvent As LogEventInfo)
        ' Get the appropriate rule matching this LogLevel 
        Dim matchingRule As DataGridViewRowColoringRule = Nothing
        For Each rule As DataGridViewRowColoringRule In RowColoringRules
            ' The first row-coloring rule that matches the condition 
            ' will be returned.
            ' Therefore, the order of row-coloring rules is important
            If rule.CheckCondition(logEvent) Then
                matchingRule = rule
                Exit For
            End If
        Next rule

        ' Worked case: with no configured rules and defaults on, a Warn event fails the Fatal and
        ' Error rules. It then takes the Warn rule: orange text, underlined.
        If UseDefaultRowColoringRules AndAlso matchingRule Is Nothing Then
            For Each rule As DataGridViewRowColoringRule In _defaultDataGridViewRowColoringRules
                ' The first row-coloring rule that matches the condition 
                ' will be returned.
                ' Therefore, the order of row-coloring rules is important
                If rule.CheckCondition(logEvent) Then
                    matchingRule = rule
                    Exit For
                End If
            Next

        End If

        ' Default has no condition, so every event leaves this point with a non-Nothing rule.
        If matchingRule Is Nothing Then matchingRule = DataGridViewRowColoringRule.[Default]

        ' The message is rendered once here and passed on. A failure adding the event to the table
        ' is ignored, so the grid is still sent the row text.
        Dim messageText As String = Layout.Render(logEvent)
        Try
            ' Save the logEvent 
            _logEvents.Add(logEvent, matchingRule)
        Catch ex As Exception
            'The Log is not loaded
        End Try

        FindDataGridViewAndSendTheMessage(messageText, matchingRule)
    End Sub

    Private Sub FindDataGridViewAndSendTheMessage(ByVal messageText As String, ByVal rule As DataGridViewRowColoringRule)
        ' These early returns drop the grid message, although the event has already been stored in
        ' the table.
        If _view Is Nothing Then Return
        Dim dgv As DataGridView = _view.GetDataGrid()
        If dgv Is Nothing Then Return
        ' A grid with no columns receives the configured _columns. If none are configured, the
        ' message is dropped.
        If dgv.ColumnCount = 0 Then
            If _columns Is Nothing Then Return
            dgv.Columns.AddRange(CType(New ArrayList(_columns).ToArray(GetType(DataGridViewColumn)), DataGridViewColumn()))
        End If

        SyncLock _q
            _q.Enqueue(New LogMessage(dgv, messageText, rule))
        End SyncLock

        ' On the UI thread the queue is drained at once. Otherwise BeginInvoke posts the drain to
        ' the grid's thread without blocking the logger. One drain empties everything queued so
        ' far, so a later posted drain may find the queue empty and return immediately.
        If Not dgv.InvokeRequired Then
            SendMessagesToDataGridView()
        Else
            dgv.BeginInvoke(New MethodInvoker(AddressOf SendMessagesToDataGridView))
        End If
    End Sub

    ''' <summary>
    ''' Exposes the shared table for binding. Setting it redirects where every instance stores
    ''' events.
    ''' </summary>
    Public Property BindingSource As LogEventDataTable
        Get
            Return _logEvents
        End Get
        Set(ByVal value As LogEventDataTable)
            _logEvents = value
        End Set
    End Property

    Private Sub SendMessagesToDataGridView()
        Dim lm As LogMessage
        Do
            ' Only the dequeue is locked. The grid work runs outside the lock, so writers on other
            ' threads are not held up.
            SyncLock _q
                If _q.Count = 0 Then Exit Do
                lm = _q.Dequeue()
            End SyncLock

            SendTheMessageToDataGridView(lm.Grid, lm.Message, lm.Rule)
        Loop
    End Sub

    Private Sub SendTheMessageToDataGridView(ByVal dgv As DataGridView, ByVal messageText As String, ByVal rule As DataGridViewRowColoringRule)

        Dim len As Integer
        len = dgv.Text.Length

        Dim row As New DataGridViewRow

    End Sub

    Private Function GetColorFromString(ByVal colorName As String, ByVal defaultColor As Color) As Color
        ' "Empty" is the rules' marker for no override and yields defaultColor, as does a name
        ' that Color.FromName turns into Color.Empty.
        If colorName = "Empty" Then
            Return defaultColor
        End If

        Dim c As Color = Color.FromName(colorName)
        If c = Color.Empty Then
            Return defaultColor
        End If

        Return c
    End Function

#End Region

End Class
