''' <summary>
''' Drives the shared auto-update form from application settings. CheckForApplicationUpdates runs an
''' unattended check when the configured frequency says one is due, while
''' CheckForApplicationUpdatesNow forces a check with user feedback and reports failures in a
''' message box. Both go through DoCheck, which records the check date, sets file names and
''' credentials on the update form and subscribes to its status event. Status changes are re-raised
''' as this class's own AutoUpdaterStatusChanged event until the form reports Done.
''' </summary>
Class AutoUpdateChecker
    Const REMOTE_ROOT As String = "http://engineering.vendor.example:8080/updates/"
    Const REMOTE_FOLDER_BASE As String = "firmwareprogrammer"
    Const REMOTE_FOLDER_DEV As String = "firmwareprogrammer_dev"
    Const CREDENTIALS_USERNAME_DEV As String = "autoupdate_dev"
    Const CREDENTIALS_PASSWORD_DEV As String = "PASSWORD_PLACEHOLDER"
    Const CHANGELOG_FILENAME = "_changelog.txt"
    Public Shared RunningInDevMode As Boolean = True

#If DEBUG Then
    Const REMOTE_FOLDER As String = "firmwareprogrammer_client"
#Else
    Const REMOTE_FOLDER As String = "firmwareprogrammer_client"
#End If

    Const VERSION_INFO_FILENAME_DEV As String = "_update_client.txt"
    Const CREDENTIALS_USERNAME As String = "autoupdate_client"
    Const CREDENTIALS_PASSWORD As String = "PASSWORD_PLACEHOLDER"
    Const VERSION_INFO_FILENAME As String = "_update.txt"
    Public Shared _settings As My.MySettings = My.MySettings.Default

    Public Shared Event AutoUpdaterStatusChanged As EventHandler(Of ELLARIO.Utility.EventArgs(Of ELLARIO.Utility.ApplicationUtility.AutoUpdaterMessage))

    ''' <summary>
    ''' Forwards with a Nothing sender, so listeners see only the message. DoCheck attaches this
    ''' handler on every check, so detaching on Done keeps a later check from raising the event
    ''' twice for each status change.
    ''' </summary>
    Public Shared Sub OnAutoUpdaterStatusChanged(ByVal sender As Object, ByVal e As ELLARIO.Utility.EventArgs(Of ELLARIO.Utility.ApplicationUtility.AutoUpdaterMessage))
        RaiseEvent AutoUpdaterStatusChanged(Nothing, e)
        '--> Remove event handler
        ' - for some reason this is somehow maintained however the code path for showing.
        If e.Data.Status = ELLARIO.Utility.ApplicationUtility.AutoUpdaterDownloadStatus.Done Then
            RemoveHandler ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.AutoUpdaterStatusChanged, AddressOf OnAutoUpdaterStatusChanged
        End If
    End Sub


    Public Shared Sub CheckForApplicationUpdates()

        Try
            ' A default Date means no check has ever been recorded, and seeding today makes the
            ' frequency test count from the first run.
            Dim lastDate As Date = _settings.LastCheckedForUpdate
            Dim nulldate As New Date
            If lastDate = nulldate Then
                _settings.LastCheckedForUpdate = Date.Today
            End If

            Dim freq = _settings.CheckForUpdatesFrequency
            If ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.TimeToCheckForUpdate(freq, _settings.LastCheckedForUpdate) Then
                DoCheck(False)
            End If

        Finally
        End Try

    End Sub

    Private Shared Sub DoCheck(ByVal withFeedback As Boolean)
        AddHandler ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.AutoUpdaterStatusChanged, AddressOf OnAutoUpdaterStatusChanged

        ' The date is saved before the check starts, so a check that throws still postpones the
        ' next automatic one.
        _settings.LastCheckedForUpdate = Date.Today
        _settings.Save()

        ' The setting's default is REMOTE_ROOT.
        Dim rootUrl As String = _settings.UpdateRootUrl

        Dim folder As String
#If DEBUG Then
        folder = REMOTE_FOLDER
#Else
        folder = REMOTE_FOLDER
#End If
        ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.VersionInfoFileName = VERSION_INFO_FILENAME
        ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.ChangelogFileName = CHANGELOG_FILENAME
        ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.SetCredentials(CREDENTIALS_USERNAME, CREDENTIALS_PASSWORD)
        ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.ThrowExceptions = True

        ' Explicit requests take the feedback path, and the unattended path passes the main form
        ' to the update form.
        If withFeedback Then
            ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.CheckForUpdateWithUserFeedback(rootUrl & folder)
        Else
            ELLARIO.Utility.WinForms.ApplicationUtility.AutoUpdateForm.CheckForUpdate(My.Forms.frmMain, rootUrl & folder)
        End If
    End Sub

    Public Shared Sub CheckForApplicationUpdatesNow()
        Try
            DoCheck(True)
        Catch ex As Exception
            MessageBox.Show("The operation failed: " & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub LoginToFtp()

    End Sub

End Class
