Imports System.Net
Imports System.ComponentModel

Namespace ApplicationUtility

    ''' <summary>
    ''' Settings for checking and downloading updates. Every setting is Shared, so all instances use
    ''' the same values. The events are raised per instance.
    ''' </summary>
    Public Class AutoUpdater

        ''' <summary>
        ''' These are constants because the DefaultValue attributes below refer to them.
        ''' </summary>
        Private Const DEFAULT_REMOTE_INFO_FILENAME As String = "update.dat"
        Private Const DEFAULT_REMOTE_CHANGELOG_FILENAME As String = "changelog.txt"
        ''' <summary>
        ''' 30000 milliseconds is 30 seconds.
        ''' </summary>
        Private Const DEFAULT_TIMEOUT As Int32 = 30000

        Private Shared _remoteFolderUrl As String
        Private Shared _remoteInfoFileName As String = DEFAULT_REMOTE_INFO_FILENAME
        Private Shared _remoteChangelogFileName As String = DEFAULT_REMOTE_CHANGELOG_FILENAME
        Private Shared _timeout As Int32 = DEFAULT_TIMEOUT
        Private Shared _proxy As IWebProxy
        Private Shared _username As String
        Private Shared _password As String
        Private Shared _throwExceptions As Boolean
        ''' <summary>
        ''' Evaluated once at type initialization, giving the all-users application data folder.
        ''' </summary>
        Private Shared _updaterLocalPath As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
        ''' <summary>
        ''' Fixed at type initialization from My.Application, for example "MyApp Update". A later
        ''' change to ApplicationInfo.ProductName does not alter it.
        ''' </summary>
        Private Shared _titleText As String = String.Format("{0} Update", My.Application.Info.ProductName)

        Public Delegate Sub UpdateButtonClickedEventHandler()
        Public Event UpdateButtonClicked As UpdateButtonClickedEventHandler
        ''' <summary>
        ''' Handlers receive the new download status wrapped in the event arguments.
        ''' </summary>
        Public Event AutoUpdaterStatusChanged As EventHandler(Of EventArgs(Of AutoUpdaterDownloadStatus))

        ''' <summary>
        ''' Gets or sets the url that is used for the remote update files.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Description("The URL of the folder that contains the version information file and downloadable updater files.")> _
        Public Shared Property RemoteFolderUrl() As String
            Get
                Return _remoteFolderUrl
            End Get
            Set(ByVal value As String)
                ' Stored as given. The file names below are appended to it.
                _remoteFolderUrl = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the filename of the remote file that has the update information.  The default is update.dat.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>This is appended to the <see cref="AutoUpdater.RemoteFolderUrl" /> value.</remarks>
        <DefaultValue(GetType(String), AutoUpdater.DEFAULT_REMOTE_INFO_FILENAME)> _
        <Description("The name of the file that contains the version information.")> _
        Public Shared Property VersionInfoFileName() As String
            Get
                Return _remoteInfoFileName
            End Get
            Set(ByVal remoteInfoFileName As String)
                ' Stored as given, with no check for empty or Nothing.
                _remoteInfoFileName = remoteInfoFileName
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the filename of the remote file that has the changelog information.  The default is changelog.txt.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>This is appended to the <see cref="AutoUpdater.RemoteFolderUrl" /> value.</remarks>
        <DefaultValue(GetType(String), AutoUpdater.DEFAULT_REMOTE_CHANGELOG_FILENAME)> _
        <Description("The name of the file that contains changelog information.")> _
        Public Shared Property ChangelogFileName() As String
            Get
                Return _remoteChangelogFileName
            End Get
            Set(ByVal remoteChangelogFileName As String)
                _remoteChangelogFileName = remoteChangelogFileName
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the full path to the local destination folder.  This is where the update information will be stored.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Description("The full path to the folder that will be used as the destination for the updater files.")> _
        Public Shared Property LocalFolderPath() As String
            Get
                Return _updaterLocalPath
            End Get
            Set(ByVal updaterLocalPath As String)
                ' Stored as given. This setter does not create the folder.
                _updaterLocalPath = updaterLocalPath
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the proxy to send web requests
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Description("Set the proxy used by the autoupdater.")> _
        Public Shared Property Proxy() As System.Net.IWebProxy
            Get
                ' Filled lazily with the system default proxy. Assigning Nothing makes the next
                ' read return the default again.
                If _proxy Is Nothing Then _proxy = System.Net.WebRequest.DefaultWebProxy()
                Return _proxy
            End Get
            Set(ByVal proxy As System.Net.IWebProxy)
                _proxy = proxy
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value in milliseconds for the update request to wait before before timing out.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DefaultValue(AutoUpdater.DEFAULT_TIMEOUT)> _
        <Description("Gets or sets the timeout, in milliseconds, for the remote operations")> _
        Public Shared Property Timeout() As Int32
            Get
                Return _timeout
            End Get
            Set(ByVal timeout As Int32)
                ' No range check is made, so zero or negative values are stored unchanged.
                _timeout = timeout
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the title text of the download dialog.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Description("Gets or sets the text that appears on the title bar of the download dialog and any message boxes that might be displayed.")> _
        Public Shared Property TitleText() As String
            Get
                Return _titleText
            End Get
            Set(ByVal titleText As String)
                _titleText = titleText
            End Set
        End Property

        Public Shared Property UserName() As String
            Get
                Return _username
            End Get
            Set(ByVal username As String)
                _username = username
            End Set
        End Property

        Public Shared Property Password() As String
            Get
                Return _password
            End Get
            Set(ByVal password As String)
                _password = password
            End Set
        End Property

        Public Shared Property ThrowExceptions() As Boolean
            Get
                ' Defaults to False until set.
                Return _throwExceptions
            End Get
            Set(ByVal throwExceptions As Boolean)
                _throwExceptions = throwExceptions
            End Set
        End Property

    End Class

End Namespace
