Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Windows.Forms

Imports ELLARIO.Utility.ApplicationUtility
Imports ELLARIO.Utility.Extensions

#Const DEBUG_AUTOUDATER = True

Namespace ApplicationUtility
''' <summary>
''' A simple, drop-in autoupdater that checks for new versions of an application based on a version information file
''' stored remotely (perhaps on the same server as the application installation files). If a newer version is found,
''' the user can be prompted to download and run the installer file.
''' </summary>
Public Class AutoUpdateForm
    Inherits Form

#Region "Properties"
    Private Const DEFAULT_REMOTE_INFO_FILENAME As String = "update.dat"
    Private Const DEFAULT_REMOTE_CHANGELOG_FILENAME As String = "changelog.txt"
    Private Const DEFAULT_TIMEOUT As Integer = 5000

    Private Shared _remoteFolderUrl As String
    ''' <summary>
    ''' The URL of the folder that contains the version information file and downloadable updater files.
    ''' </summary>
    <Description("The URL of the folder that contains the version information file and downloadable updater files.")>
    Public Shared Property RemoteFolderUrl() As String
        Get
            Return _remoteFolderUrl
        End Get
        Set(ByVal value As String)
            _remoteFolderUrl = value
        End Set
    End Property

    Private Shared _remoteInfoFileName As String = DEFAULT_REMOTE_INFO_FILENAME
    ''' <summary>
    ''' The name of the file that contains the version information.
    ''' </summary>
    ''' <value>
    ''' Default = "update.dat"
    ''' </value>
    <DefaultValue(GetType(String), DEFAULT_REMOTE_INFO_FILENAME),
    Description("The name of the file that contains the version information.")>
    Public Shared Property VersionInfoFileName() As String
        Get
            Return _remoteInfoFileName
        End Get
        Set(ByVal value As String)
            _remoteInfoFileName = value
        End Set
    End Property

    Private Shared _remoteChangelogFileName As String = DEFAULT_REMOTE_CHANGELOG_FILENAME
    ''' <summary>
    ''' The name of the file that contains changelog information.  Default is changelog.txt
    ''' </summary>
    <Description("The name of the file that contains changelog information."),
    DefaultValue(GetType(String), DEFAULT_REMOTE_CHANGELOG_FILENAME)>
    Public Shared Property ChangelogFileName() As String
        Get
            Return _remoteChangelogFileName
        End Get
        Set(ByVal value As String)
            _remoteChangelogFileName = value
        End Set
    End Property

    Private Shared _updaterLocalPath As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
    ''' <summary>
    ''' The full path to the folder that will be used as the destination for the updater files.
    ''' </summary>
    <Description("The full path to the folder that will be used as the destination for the updater files.")>
    Public Shared Property LocalFolderPath() As String
        Get
            Return _updaterLocalPath
        End Get
        Set(ByVal value As String)
            _updaterLocalPath = value
        End Set
    End Property

    Private Shared _proxy As IWebProxy
    ''' <summary>
    ''' Set the proxy used by the autoupdater.
    ''' </summary>
    <Description("Set the proxy used by the autoupdater.")>
    Public Shared Property Proxy() As IWebProxy
        Get
            If (_proxy Is Nothing) Then
                _proxy = WebRequest.DefaultWebProxy
            End If

            Return _proxy
        End Get
        Set(ByVal value As IWebProxy)
            _proxy = value
        End Set
    End Property

    Public Shared Sub SetProxy(ByVal proxyAddress As String, ByVal proxyBypassOnLocal As Boolean, ByVal proxyUserName As String, ByVal proxyPassword As String, ByVal proxyDomain As String)
        Dim Credentials = New NetworkCredential(proxyUserName, proxyPassword, proxyDomain)
        Proxy = New WebProxy(proxyAddress, proxyBypassOnLocal, Nothing, Credentials)
    End Sub

    Private Shared _timeout As Integer = DEFAULT_TIMEOUT
    ''' <summary>
    ''' Gets or sets the timeout, in milliseconds, for the remote operations
    ''' </summary>
    ''' <value>
    ''' Default = 5000
    ''' </value>
    <DefaultValue(DEFAULT_TIMEOUT)>
    <Description("Gets or sets the timeout, in milliseconds, for the remote operations")>
    Public Shared Property Timeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal value As Integer)
            _timeout = value
        End Set
    End Property

    Private Shared _titleText As String = String.Format("{0} Update", My.Application.Info.ProductName)
    ''' <summary>
    ''' Gets or sets the text that appears on the title bar of the download dialog and any message boxes that might be displayed.
    ''' </summary>
    <Description("Gets or sets the text that appears on the title bar of the download dialog and any message boxes that might be displayed.")>
    Public Shared Property TitleText() As String
        Get
            Return _titleText
        End Get
        Set(ByVal value As String)
            _titleText = value
        End Set
    End Property

    Private Shared _checking As Boolean = True
    Private Shared _closing As Boolean = False
    Private Shared _username As String
    Public Shared Property UserName() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Private Shared _password As String
    Public Shared Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Private Shared _owner As Form
    Public Shared Property Owner() As Form
        Get
            Return _owner
        End Get
        Set(ByVal value As Form)
            _owner = value
        End Set
    End Property

    Private Shared _throwExceptions As Boolean
    Public Shared Property ThrowExceptions() As Boolean
        Get
            Return _throwExceptions
        End Get
        Set(ByVal value As Boolean)
            _throwExceptions = value
        End Set
    End Property

#End Region

#Region "Event Handling Declarations"
    ' A special event that is fired when the user clicks the Update button in the user interface.
    Public Event UpdateButtonClicked()

    ' An event that is raised when the status changes
    Public Shared Event AutoUpdaterStatusChanged As EventHandler(Of EventArgs(Of AutoUpdaterMessage))

    Public Shared Sub OnAutoUpdaterStatusChanged(ByVal text As String, ByVal status As AutoUpdaterDownloadStatus)
        Dim message As AutoUpdaterMessage = New AutoUpdaterMessage(text, status)
        Dim args As EventArgs(Of AutoUpdaterMessage) = New EventArgs(Of AutoUpdaterMessage)(message)
        RaiseEvent AutoUpdaterStatusChanged(Nothing, args)
    End Sub
#End Region

#Region "Changelog"
    Private _txtChangelogMinimumHeight As Integer
    Private _topPanelMinimumHeight As Integer
    Private _changelogLoaded As Boolean
    Private _changelogTimer As Timer

    Public Sub New()
        InitializeComponent()

        _title = String.Format("{0} Update", My.Application.Info.ProductName)
        _labela = "Checking for updates..."
        _labelb = ""
    End Sub

    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            _txtChangelogMinimumHeight = txtChangelog.MinimumSize.Height
            _topPanelMinimumHeight = TopPanel.MinimumSize.Height
            TopPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            ExpandPanel()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lblHeader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeader.Click
        If Not _changelogLoaded Then
            LoadChangelog()
        End If
        ExpandPanel()
    End Sub

    ''' <summary>
    ''' Collapses the changelog panel when it is expanded, and expands it when it is collapsed.
    ''' </summary>
    Private Sub ExpandPanel()
        Static expanded As Boolean = True
        Static changelogHeight As Integer

        Try
            If expanded Then
                changelogHeight = CollapsiblePanel.Height - HeaderPanel.Height
                txtChangelog.MinimumSize = New System.Drawing.Size(0, 0)
                CollapsiblePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                CollapsiblePanel.MinimumSize = New System.Drawing.Size(0, HeaderPanel.Height)
                CollapsiblePanel.Height = HeaderPanel.Height
                TopPanel.MinimumSize = New System.Drawing.Size(0, _topPanelMinimumHeight)
                Me.MinimumSize = New System.Drawing.Size(0, TopPanel.MinimumSize.Height + CollapsiblePanel.MinimumSize.Height + BottomPanel.MinimumSize.Height + (Me.Size.Height - Me.ClientSize.Height))
                Me.Height = Me.Height - changelogHeight
                CollapsiblePanel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                TopPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            Else
                TopPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                TopPanel.MinimumSize = New System.Drawing.Size(0, TopPanel.Height)
                CollapsiblePanel.Height = changelogHeight + HeaderPanel.Height
                CollapsiblePanel.MinimumSize = New System.Drawing.Size(0, _txtChangelogMinimumHeight + HeaderPanel.Height)
                CollapsiblePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Me.Height = Me.Height + changelogHeight
                txtChangelog.Visible = True
                txtChangelog.MinimumSize = New System.Drawing.Size(0, _txtChangelogMinimumHeight)
                CollapsiblePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                Me.MinimumSize = New System.Drawing.Size(0, TopPanel.MinimumSize.Height + CollapsiblePanel.MinimumSize.Height + BottomPanel.MinimumSize.Height + (Me.Size.Height - Me.ClientSize.Height))
            End If

            expanded = Not expanded
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lblHeader_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeader.MouseEnter
        lblHeader.ForeColor = System.Drawing.SystemColors.HotTrack
    End Sub

    Private Sub lblHeader_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeader.MouseLeave
        lblHeader.ForeColor = System.Drawing.SystemColors.ControlText
    End Sub

    Private Sub LoadChangelog()
        Try
            txtChangelog.Text = "Downloading changelog..."

            Dim changelogUrl As String = UrlCombine(_remoteFolderUrl, _remoteChangelogFileName)
            Dim client As New WebClient()
            AddHandler client.OpenReadCompleted, AddressOf Changelog_OpenReadCompleted
            client.Credentials = GetCredentials()
            client.Proxy = Proxy
            client.OpenReadAsync(New Uri(changelogUrl))

            _changelogTimer = New Timer()
            _changelogTimer.Interval = Timeout
            _changelogTimer.Start()
            AddHandler _changelogTimer.Tick, AddressOf _changelogTimer_Tick
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _changelogTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If _changelogTimer IsNot Nothing Then
                _changelogTimer.Stop()
                RemoveHandler _changelogTimer.Tick, AddressOf _changelogTimer_Tick
            End If
        Catch ex As Exception
        End Try

        txtChangelog.Text = "The request timed out before receiving a response."
    End Sub

    Private Sub Changelog_OpenReadCompleted(ByVal sender As Object, ByVal e As OpenReadCompletedEventArgs)
        Try
            RemoveHandler DirectCast(sender, WebClient).OpenReadCompleted, AddressOf Changelog_OpenReadCompleted
            _changelogTimer.Stop()
        Catch ex As Exception
        End Try

        If e.Cancelled Then Return
        If e.Error IsNot Nothing Then Return

        Try
            Dim s As String = ""
            Using Reader As New StreamReader(e.Result)
                s = Reader.ReadToEnd()
            End Using

            s = s.Replace(vbLf, vbCrLf)
            txtChangelog.Text = s
            _changelogLoaded = True
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub
#End Region

#Region "Methods"
    Public Shared Sub CheckForUpdate(ByVal form As Form, ByVal remoteFolderUrl As String)
        _owner = form

        OnAutoUpdaterStatusChanged(MESSAGE_INITIALIZING, AutoUpdaterDownloadStatus.Initializing)
        'Call the common method.
        CheckForUpdateCommon(remoteFolderUrl)
    End Sub

    Public Shared Sub CheckForUpdate(ByVal remoteFolderUrl As String, ByVal userName As String, ByVal password As String)
        OnAutoUpdaterStatusChanged(MESSAGE_INITIALIZING, AutoUpdaterDownloadStatus.Initializing)

        'Set the credentials
        SetCredentials(userName, password)

        'Call the common method.
        CheckForUpdateCommon(remoteFolderUrl)
    End Sub

    Private Const MESSAGE_INITIALIZING As String = "The autoupdater is initializing."

    Private Shared _showUserFeedback As Boolean
    Public Shared Sub CheckForUpdateWithUserFeedback(ByVal remoteFolderUrl As String)
        OnAutoUpdaterStatusChanged(MESSAGE_INITIALIZING, AutoUpdaterDownloadStatus.Initializing)
        _showUserFeedback = True 'Set this value so that upon errors, a message box will show up

        'Call the common method
        CheckForUpdateCommon(remoteFolderUrl)
    End Sub
    Public Shared Sub CheckForUpdateWithUserFeedback(ByVal remoteFolderUrl As String, ByVal username As String, ByVal password As String)
        OnAutoUpdaterStatusChanged(MESSAGE_INITIALIZING, AutoUpdaterDownloadStatus.Initializing)
        _showUserFeedback = True 'Set this value so that upon errors, a message box will show up

        'Set the credentials property
        SetCredentials(username, password)

        'Call the common method
        CheckForUpdateCommon(remoteFolderUrl)
    End Sub


    Private Shared Sub CheckForUpdateCommon(ByVal remoteFolderUrl As String)
        _remoteFolderUrl = remoteFolderUrl
        _checking = True
        _closing = False 'Re-set this value in case it is being shown a second time.

        _frm = New AutoUpdateForm()
        If _showUserFeedback Then
            If _owner IsNot Nothing Then
                _frm.Show(_owner)
            Else
                _frm.Show()
            End If
        Else
            _frm.frm_Shown(Nothing, Nothing)
        End If
    End Sub

    Private Sub frm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If _checking Then
            OnAutoUpdaterStatusChanged("The autoupdater has been initialized.", AutoUpdaterDownloadStatus.Initialized)
            _bgw = New BackgroundWorker()
            AddHandler _bgw.DoWork, AddressOf StartChecking
            _bgw.RunWorkerAsync()
        End If
    End Sub

    Private Shared _app As Application
    Private Shared _bgw As BackgroundWorker
    Private Shared _frm As AutoUpdateForm

    ''' <summary>
    ''' Stores the credentials that are to be used during the download.
    ''' </summary>
    Public Shared Sub SetCredentials(ByVal user As String, ByVal pass As String)
        _username = user
        _password = pass
    End Sub

    ''' <summary>
    ''' Returns the credentials that are to be used during the download.
    ''' </summary>
    Private Shared Function GetCredentials() As ICredentials
        Return New NetworkCredential(_username, _password)
    End Function

#End Region

#Region "Form"
    ''' <summary>
    ''' The name of the file that will be downloaded and executed.
    ''' </summary>
    Private _updaterLocalFullFileName As String

    ''' <summary>
    ''' The URL of the file on the web server that contains version info.
    ''' </summary>
    Private _updateInfoUrl As String

    ''' <summary>
    ''' The parsed version read from the web server.
    ''' </summary>
    Private _updateVersion As Version

    ''' <summary>
    ''' The parsed name of the file that will be downloaded and executed, read from the web server.
    ''' </summary>
    Private _updateFileName As String

#Region "Client"

    Private _webClient As New WebClient()

    Private Shared _tmrDownloadInfo As Timer
    Private _tmrDownloadUpdater As New Timer()

#End Region
#End Region

#Region "Sever downloads"
    Private Const MESSAGE_DOWNLOAD_CANCELLED As String = "The download was cancelled."

        Private _title As String = Me.Text
        Private _labela As String = ""
        Private _labelb As String = ""
        Private _progress As Integer = 0
        Private _progressMaximum As Integer = 100
        Private _btnUpdateVisible As Boolean = False

    Private Delegate Sub UpdateDelegate()
    Private Sub UpdateUi()
        If Me.InvokeRequired() Then
            Dim d As New UpdateDelegate(AddressOf UpdateUi_Main)
            Me.BeginInvoke(d)
        Else
            UpdateUi_Main()
        End If
    End Sub

    Private Sub UpdateUi_Main()
        Try
            Me.Text = _title
            Me.Label1.Text = _labela
            Me.Label2.Text = _labelb
            If _progress > 0 Then
                Me.ProgressBar1.Visible = True
            End If
            SyncLock New Object()
                _progressMaximum = Math.Max(_progress, _progressMaximum)
                Me.ProgressBar1.Maximum = _progressMaximum
                Me.ProgressBar1.Value = _progress
            End SyncLock
            Me.btnUpdate.Visible = _btnUpdateVisible
        Catch ex As Exception
            Dim s As String = String.Format("progress = {0}-{1}-{2}",
                                            Me.ProgressBar1.Minimum, Me.ProgressBar1.Value, Me.ProgressBar1.Maximum)
            OnAutoUpdaterStatusChanged("UpdateUI: " & s & ex.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try
    End Sub

    Private Sub StartChecking()
        Try
            OnAutoUpdaterStatusChanged("The autoupdater is checking for updates.", AutoUpdaterDownloadStatus.Checking)

            _title = String.Format("{0} Update", My.Application.Info.ProductName)

            _labela = "Checking for updates..."
            _labelb = ""
            UpdateUi()

            _updateInfoUrl = UrlCombine(_remoteFolderUrl, _remoteInfoFileName)

            OnAutoUpdaterStatusChanged("Getting web proxy.", AutoUpdaterDownloadStatus.Checking)
            _webClient.Proxy = Proxy

            OnAutoUpdaterStatusChanged("Getting credentials.", AutoUpdaterDownloadStatus.Checking)
            _webClient.Credentials = GetCredentials()

            OnAutoUpdaterStatusChanged("Setting timeout for update info file download.", AutoUpdaterDownloadStatus.Checking)
            _tmrDownloadInfo = New Timer
            _tmrDownloadInfo.Interval = Timeout
            AddHandler _tmrDownloadInfo.Tick, AddressOf _tmrDownloadInfo_Tick
            _tmrDownloadInfo.Start()

            OnAutoUpdaterStatusChanged("Downloading update info file.", AutoUpdaterDownloadStatus.Checking)
            AddHandler _webClient.OpenReadCompleted, AddressOf Info_OpenReadCompleted
            _webClient.OpenReadAsync(New Uri(_updateInfoUrl))

            '**** Here, the form stays open -- perhaps idle forever -- awaiting the asynchronous callbacks
        Catch ex As Exception
            OnAutoUpdaterStatusChanged("StartChecking: " & ex.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try
    End Sub

    Private Shared Sub _tmrDownloadInfo_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Static done As Boolean = False
        Try
            If _tmrDownloadInfo IsNot Nothing Then
                _tmrDownloadInfo.Stop()
                RemoveHandler _tmrDownloadInfo.Tick, AddressOf _tmrDownloadInfo_Tick
            End If
        Catch
        End Try

        Dim message As String = "The autoupdate request timed out before receiving a response"

        If _showUserFeedback And (Not _closing) And (Not done) Then
            done = True
            ShowWarning(message)
        End If

        OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.DownloadUpdateInfoFileTimedOut)

    End Sub

    Private Sub Info_OpenReadCompleted(ByVal sender As Object, ByVal e As System.Net.OpenReadCompletedEventArgs)


        RemoveHandler _webClient.OpenReadCompleted, AddressOf Info_OpenReadCompleted
        _tmrDownloadInfo.Stop()
        RemoveHandler _tmrDownloadInfo.Tick, AddressOf _tmrDownloadInfo_Tick

        Dim message As String = ""

        If e.Cancelled Then
            OnAutoUpdaterStatusChanged(MESSAGE_DOWNLOAD_CANCELLED, AutoUpdaterDownloadStatus.Cancelled)
            Return
        End If

        If e.Error IsNot Nothing Then
            message = "An error occurred with the download: \n\n" & e.Error.Message

            If message.Contains("404") Then
                message &= "\nFolder:\t" & RemoteFolderUrl
                message &= "\nFile:\t" & _remoteInfoFileName
            End If

            message = message.T()
            OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.DownloadUpdateInfoFileFailed)

            If _showUserFeedback And (Not _closing) Then
                ShowInformation(message)
            End If


        Else

            Try
                Dim s As String = ""
                Using Reader As New StreamReader(e.Result)
                    s = Reader.ReadToEnd()
                End Using

                ParseInfoFile(s)

                Dim currentVersion As New Version(System.Windows.Forms.Application.ProductVersion)


                If (_updateVersion > currentVersion) Then

                    _labela = "An update is available."
                    _labelb = ""
                    UpdateUi()

                    OnAutoUpdaterStatusChanged("Requesting confirmation from user to download the udpate.", AutoUpdaterDownloadStatus.RequestingConfirmationFromUser)
                    If ConfirmDownload(_updateVersion) Then

                        message = "Initializing the download of the updater."

                        _labelb = message
                        UpdateUi()

                        StartDownload()

                    Else
                        ' Cancelled
                        _labelb = MESSAGE_DOWNLOAD_CANCELLED
                        UpdateUi()
                        OnAutoUpdaterStatusChanged(MESSAGE_DOWNLOAD_CANCELLED, AutoUpdaterDownloadStatus.Cancelled)
                        Me.Close()

                    End If


                Else
                    message = String.Format("You already have the latest version ({0}).", currentVersion)

                    _labela = message

                    _labelb = ""
                    UpdateUi()
                    If _showUserFeedback And (Not _closing) Then
                        ShowInformation(message)
                    End If
                    OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.NoUpdatesNeeded)
                    Me.Close()

                End If


            Catch exc As Exception
                OnAutoUpdaterStatusChanged(exc.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
                Me.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Extracts the version number and file name of the updater to be downloaded.
    ''' </summary>
    ''' <param name="contents">The version number and the file name, separated by a |</param>
    Private Sub ParseInfoFile(ByVal contents As String)

        If contents = "" Then Exit Sub

        Try
            Dim u As String() = contents.Split("|")
            _updateVersion = New Version(u(0))
            _updateFileName = u(1)
        Catch ex As Exception
            OnAutoUpdaterStatusChanged("Could not parse the info file: " + ex.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try
    End Sub

    Private Function ConfirmDownload(ByVal availableVersion As Version) As Boolean
        Dim downloadMessage As String = String.Format("An update is available. " & vbNewLine & "Do you want to download version {0}?" & vbNewLine & vbNewLine, availableVersion.ToString())
        Dim downloadWarning As String = "An upgrade program will be downloaded in the background " & vbNewLine & "and then executed when download is complete." & vbNewLine & "You may be asked to confirm the execution of the upgrade " & vbNewLine & "program when it starts."
        downloadMessage += downloadWarning

        Dim title As String = Me.Text
        Dim result As System.Windows.Forms.DialogResult = ShowInformation(downloadMessage, title, MessageBoxButtons.YesNo)

        Return result = System.Windows.Forms.DialogResult.Yes

    End Function

    Private Sub StartDownload()
        OnAutoUpdaterStatusChanged("Starting the download", AutoUpdaterDownloadStatus.DownloadingUpdateSetupFile)

        _checking = False
        If Not Me.Visible Then
            _owner.Invoke(New EventHandler(AddressOf ShowAbove))
            _bgw = New BackgroundWorker()

            AddHandler _bgw.DoWork, AddressOf StartDownload_OnIdle

            _bgw.RunWorkerAsync()
        Else
            StartDownload_OnIdle(Nothing, Nothing)
        End If

    End Sub

    Private Sub ShowAbove(ByVal sender As Object, ByVal e As EventArgs)
        Me.Show(_owner)
    End Sub

    Private Sub StartDownload_OnIdle(ByVal sender As Object, ByVal e As EventArgs)

        RemoveHandler _bgw.DoWork, AddressOf StartDownload_OnIdle

        _labela = "Starting the download..."
        _labelb = ""
        UpdateUi()

        _updaterLocalFullFileName = System.IO.Path.Combine(_updaterLocalPath, _updateFileName)

        If Not IsInsideFolder(_updaterLocalPath, _updaterLocalFullFileName) Then
            Dim invalidMessage As String = "The updater file name in the update info file is not valid."
            _labela = invalidMessage
            _labelb = ""
            UpdateUi()
            OnAutoUpdaterStatusChanged(invalidMessage, AutoUpdaterDownloadStatus.ExceptionOccurred)
            Me.Close()
            Return
        End If

        If _closing Then Return

        'First check to see if an updater of the same name exists in this directory
        Try
            If File.Exists(_updaterLocalFullFileName) Then
                Dim q = "You have downloaded this version before.\nDo you want to redownload the file?"
                Dim result As System.Windows.Forms.DialogResult = ShowQuestion(q.Replace("\n", vbNewLine), "Redownload file?", MessageBoxButtons.YesNoCancel)
                If result = DialogResult.Cancel Then
                    Me.Close()
                    Return
                End If
                If result = DialogResult.No Then
                    ConfirmStartUpdate()
                    Return
                End If
            End If
        Catch exc As Exception
            OnAutoUpdaterStatusChanged("Start download (1): " + exc.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try

        'Go download the updater, since a newer version exists on the web server
        Try
            If _closing Then Return

            AddHandler _webClient.DownloadProgressChanged, AddressOf UpdaterDownload_ProgressChanged
            AddHandler _webClient.DownloadFileCompleted, AddressOf Updater_DownloadFileCompleted

            AddHandler _tmrDownloadUpdater.Tick, AddressOf _tmrDownloadUpdater_Tick
            _tmrDownloadUpdater.Interval = Timeout
            _tmrDownloadUpdater.Start()

            _progress = 1
            UpdateUi()

            'Begin the download
            Dim updaterUrl As String = UrlCombine(_remoteFolderUrl, _updateFileName)
            _webClient.DownloadFileAsync(New Uri(updaterUrl), _updaterLocalFullFileName)

        Catch exc As Exception
            OnAutoUpdaterStatusChanged("Start download (2): " + exc.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try
    End Sub

    Private Sub _tmrDownloadUpdater_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If _tmrDownloadUpdater IsNot Nothing Then
                RemoveHandler _tmrDownloadUpdater.Tick, AddressOf _tmrDownloadUpdater_Tick

            End If

        Catch exc As Exception
            OnAutoUpdaterStatusChanged("Download Updater Timer: " + exc.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try
        Dim message As String = "The download request timed out before receiving a response"

        _labela = message
        _labelb = ""
        UpdateUi()

        If _showUserFeedback And Not _closing Then
            ShowWarning(message)
        End If
        OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.DownloadUpdateSetupFileTimedOut)
    End Sub

    Private Sub UpdaterDownload_ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        _tmrDownloadUpdater.Stop()

        ' Restart the timeout count.
        _tmrDownloadUpdater.Start()

        'Set the progress bar maximum
        If (ProgressBar1.Value < e.TotalBytesToReceive) Then
            _progressMaximum = e.TotalBytesToReceive
            UpdateUi()

        End If

        _progress = e.BytesReceived

        _labela = "Downloading the updater..."
        _labelb = String.Format("Downloaded {0} of {1}", FormatBytes(e.BytesReceived), FormatBytes(e.TotalBytesToReceive))
        UpdateUi()
    End Sub

    Private Sub Updater_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Try
            _tmrDownloadUpdater.Stop()
            RemoveHandler _tmrDownloadUpdater.Tick, AddressOf _tmrDownloadUpdater_Tick

            RemoveHandler _webClient.DownloadProgressChanged, AddressOf UpdaterDownload_ProgressChanged
            RemoveHandler _webClient.DownloadFileCompleted, AddressOf Updater_DownloadFileCompleted
        Catch
        End Try

        If _closing Then Return

        If e.Cancelled Then
            OnAutoUpdaterStatusChanged(MESSAGE_DOWNLOAD_CANCELLED, AutoUpdaterDownloadStatus.Cancelled)
            Return
        End If

        If e.Error IsNot Nothing Then
            Const message As String = "An error occurred while attempting to download the file."
            OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.DownloadUpdateSetupFileFailed)
            _labela = message
            _labelb = e.Error.Message
            UpdateUi()

            Dim result As System.Windows.Forms.DialogResult = ShowQuestion(message & vbNewLine & vbNewLine & e.Error.Message, , MessageBoxButtons.RetryCancel)
            If result = Windows.Forms.DialogResult.Cancel Then
                Me.Close()

            Else
                StartDownload()
            End If

            Return
        End If

        ConfirmStartUpdate()
    End Sub

    Private Sub ConfirmStartUpdate()


        Try
            _labela = "The updater is ready."
            _labelb = "Click " & btnUpdate.Text & " to update the " & My.Application.Info.ProductName & " program. The program will be closed for the update process and restarted after the update is complete."
            _btnUpdateVisible = True
            UpdateUi()
        Catch ex As Exception
            Dim message = "An error occurred while trying to run the updater."

            _labela = message
            _labelb = ""
            UpdateUi()

            OnAutoUpdaterStatusChanged(message & ": " & ex.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        Dim message As String
        message = "Starting the updater..."

        _labela = message
        _labelb = "The " & My.Application.Info.ProductName & " program will be closed. A confirmation may be displayed, asking you to verify that you want to run the updater."
        UpdateUi()


        Dim Arguments = "/sp /verysilent /norestart"

        Try


            OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.UpgradeStarted)
            Dim P As Process

            P = Process.Start(_updaterLocalFullFileName, Arguments)

            'If the updater has already exited with a non-zero code, it failed to run
            If P.HasExited AndAlso P.ExitCode > 0 Then

                Dim exitCodeReason As String = ""
                'See if an error code was returned.
                Select Case P.ExitCode
                    Case 0
                        exitCodeReason = "Setup was successfully run to completion."
                    Case 1
                        exitCodeReason = "Setup failed to initialize."
                    Case 2
                        exitCodeReason = "The user clicked Cancel in the wizard before the actual installation started, or chose 'No' on the opening 'This will install...' message box."
                    Case 3
                        exitCodeReason = "A fatal error occurred while preparing to move to the next installation phase (for example, from displaying the pre-installation wizard pages to the actual installation process). This should never happen except under the most unusual of circumstances, such as running out of memory or Windows resources."
                    Case 4
                        exitCodeReason = "A fatal error occurred during the actual installation process. "
                    Case 5
                        exitCodeReason = "The user clicked Cancel during the actual installation process, or chose Abort at an Abort-Retry-Ignore box. "
                    Case 6
                        exitCodeReason = "The Setup process was forcefully terminated by the debugger (Run | Terminate was used in the IDE). "
                End Select

                OnAutoUpdaterStatusChanged(message, AutoUpdaterDownloadStatus.UpgradeFailed)
                ShowWarning("The updater was not able to run.")
            Else
                OnAutoUpdaterStatusChanged("The application is restarting.", AutoUpdaterDownloadStatus.RestartingApplication)
                System.Windows.Forms.Application.Exit()
            End If

        Catch ex As Exception

            Dim exitMessage = "An error occurred while trying to run the updater."

            _labela = exitMessage
            _labelb = ex.Message
            UpdateUi()

            OnAutoUpdaterStatusChanged(exitMessage & ": " & ex.Message, AutoUpdaterDownloadStatus.ExceptionOccurred)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        OnAutoUpdaterStatusChanged("The Cancel button was pressed.", AutoUpdaterDownloadStatus.Cancelled)
        _checking = False
        _closing = True


        Me.Close()
        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Returns True if the given file path resolves to a location inside the given folder.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal fullFileName As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Dim target As String = Path.GetFullPath(fullFileName)
            Return target.Length > basePath.Length AndAlso target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function UrlCombine(ByVal path1 As String, ByVal path2 As String) As String
        If Not path1.EndsWith("/") Then
            path1 &= "/"
        End If

        Return path1 & path2
    End Function

#End Region

#Region "UI Methods"
    ''' <summary>
    ''' Returns a formatted string containing a more user friendly size
    ''' than the original numBytes parameter.
    ''' </summary>
    ''' <param name="numBytes">Size of a file in bytes</param>
    Private Shared Function FormatBytes(ByVal numBytes As Double) As String
        Return FormatBytes(numBytes, "")
    End Function

    ''' <summary>
    ''' Returns a formatted string containing a more user friendly size
    ''' than the original numBytes parameter.
    ''' </summary>
    ''' <param name="numBytes">Size of a file in bytes</param>
    ''' <param name="separator">Separator between the number and the units (e.g. a space)</param>
    Private Shared Function FormatBytes(ByVal numBytes As Double, ByVal separator As String) As String
        Const DIVISOR As Integer = 1024
        ' Each unit is used up to 999 of that unit
        If (numBytes <= 999 * Math.Pow(DIVISOR, 0)) Then
            ' Up to 999 bytes, return bytes only
            Return Format(numBytes, "0") & " bytes"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 1)) Then
            ' Up to 999 KB, return KB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 1)) & separator & "KB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 2)) Then
            ' Up to 999 MB, return MB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 2)) & separator & "MB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 3)) Then
            ' Up to 999 GB, return GB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 3)) & separator & "GB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 4)) Then
            ' Up to 999 TB, return TB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 4)) & separator & "TB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 5)) Then
            ' Up to 999 PB, return PB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 5)) & separator & "PB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 6)) Then
            ' Up to 999 EB, return EB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 6)) & separator & "EB"
        ElseIf (numBytes <= 999 * Math.Pow(DIVISOR, 7)) Then
            ' Up to 999 ZB, return ZB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 7)) & separator & "ZB"
        Else
            ' Others return YB
            Return ThreeNonZeroDigits(numBytes / Math.Pow(DIVISOR, 8)) & separator & "YB"
        End If
    End Function

    ''' <summary>
    ''' Formats the given number so that only three non zero digits are visible.
    ''' e.g. 1.48, 12.7, 100, 434.
    ''' </summary>
    ''' <param name="value">The Double value that has to be formatted</param>
    ''' <returns>
    '''     Returns a string containing a maximum three non zero digits with the maximum 
    '''     possible precision of the original value.
    '''     e.g. 1.48, 12.7, 100 or 434. 
    ''' </returns>
    Private Shared Function ThreeNonZeroDigits(ByVal value As Double) As String
        Try
            If (value >= 100) Then
                ' From 100 on, show no decimals
                ' e.g. 773, 234, etc...
                Return Format(CInt(value), "")
            ElseIf (value >= 10) Then
                ' From 10 (included) to 100 (not included), show 1 decimal place
                ' e.g. 77.3, 23.4, etc
                Return Format(value, "0.0")
            Else
                ' Below 10, show 2 decimal places
                ' e.g. 7.73, 2.34, etc
                Return Format(value, "0.00")
            End If
        Catch exc As Exception
        End Try
        Return "0"
    End Function

    Private Shared Function ShowWarning(ByVal msg As String,
                                 Optional ByVal title As String = "",
                                 Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                 Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult

        Return AutoUpdateForm.ShowMessage(msg, title, buttons, MessageBoxIcon.Warning, defaultButton)
    End Function

    Private Shared Function ShowQuestion(ByVal msg As String,
                                 Optional ByVal title As String = "",
                                 Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.YesNoCancel,
                                 Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult

        Return AutoUpdateForm.ShowMessage(msg, title, buttons, MessageBoxIcon.Question, defaultButton)
    End Function

    Private Shared Function ShowInformation(ByVal msg As String,
                                 Optional ByVal title As String = "",
                                 Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                 Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult

        Return AutoUpdateForm.ShowMessage(msg, title, buttons, MessageBoxIcon.Information, defaultButton)
    End Function


    Private Shared Function ShowMessage(ByVal msg As String, ByVal title As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        Dim f As Form
        If Not _frm Is Nothing AndAlso _frm.Visible Then
            f = _frm
        Else
            f = _owner
        End If

        If title = "" Then title = TitleText

        Dim data = {f, msg, title, buttons, icon, defaultButton}

#If DEBUG_AUTOUDATER Then
        msg = msg.Replace("\n", vbNewLine)
#End If

        If f.InvokeRequired Then
            Dim args = New EventArgsResult(Of Object(), DialogResult)(data)
            f.Invoke(Sub() ShowMessageInvoked(Nothing, args))
            Do While args.Result = Windows.Forms.DialogResult.None
                System.Windows.Forms.Application.DoEvents()
            Loop
            Return args.Result
        Else
            Return System.Windows.Forms.MessageBox.Show(f, msg, title, buttons, icon)
        End If
    End Function

    Private Shared Sub ShowMessageInvoked(ByVal sender As Object, ByVal ea As EventArgsResult(Of Object(), DialogResult))
        Dim data = ea.Data
        Dim f As Form = DirectCast(data(0), Form)
        Dim msg As String = DirectCast(data(1), String)
        Dim title As String = DirectCast(data(2), String)
        Dim buttons As MessageBoxButtons = DirectCast(data(3), MessageBoxButtons)
        Dim icon As MessageBoxIcon = DirectCast(data(4), MessageBoxIcon)
        Dim defaultButton As MessageBoxDefaultButton = DirectCast(data(5), MessageBoxDefaultButton)

        ea.Result = System.Windows.Forms.MessageBox.Show(f, msg, title, buttons, icon)
    End Sub

    ''' <summary>
    ''' Determines whether to check for updates based on the Update Frequency property
    ''' and the Last Checked value.
    ''' </summary>
    ''' <returns>
    '''     Returns True if a the time between the current date/time has expired.
    '''     Reuturns False if the time has not expired or UpdateFrequency.Never was set.
    ''' </returns>
    ''' <remarks>
    '''     This function does not check to see if the form was previously 
    '''     closed by clicking the Don't remind me button.
    ''' </remarks>
    Public Shared Function TimeToCheckForUpdate(ByVal frequency As UpdateFrequency, ByVal lastChecked As Date) As Boolean
        Dim TimeSpan As TimeSpan

        Select Case frequency
            Case UpdateFrequency.Always
                Return True
            Case UpdateFrequency.Never
                Return False
            Case UpdateFrequency.Daily
                TimeSpan = New TimeSpan(24, 0, 0) '24 hours
            Case UpdateFrequency.Weekly
                TimeSpan = New TimeSpan(24 * 7, 0, 0) '24 hours * 7 days = 168 hours
            Case UpdateFrequency.Monthly
                TimeSpan = New TimeSpan(24 * 30, 0, 0) '24 hours * 30 days = 720 hours
        End Select

        ' Calculate the earliest time at which the next check is allowed.
        Dim NextCheckAllowed As Date = lastChecked + TimeSpan

        '   returns  0     - If d1 is equal to d2.
        '           -1     - If d1 is less than d2.
        '            1     - If d1 is greater than d2.

        Dim compareResult As Integer = Date.Compare(NextCheckAllowed, Now)

        ' As time goes by, the NextCheckAllowed date will come closer to the Now date.
        If compareResult <= 0 Then

            'If the newCheckDate comes before the current date/time, it is time to check for an update
            Return True

        Else
            'Otherwise, return false.
            Return False

        End If

    End Function

#End Region

#Region "Window"
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or CInt(WS_EX.NoActivate)
            Return cp
        End Get
    End Property

    Private Shadows Sub Close()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(AddressOf CloseForm))
        Else
            MyBase.Close()
        End If
        OnAutoUpdaterStatusChanged("Autoupdater is closing.", AutoUpdaterDownloadStatus.Closing)
    End Sub

    Private Sub AutoUpdateForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        OnAutoUpdaterStatusChanged("Autoupdater is closing.", AutoUpdaterDownloadStatus.Closing)
    End Sub

    Public Sub CloseForm()
        MyBase.Close()
    End Sub

    <Flags()>
    Private Enum WS_EX As UInteger
        NoActivate = &H8000000UI
    End Enum
#End Region
End Class

End Namespace
