Namespace ApplicationUtility
	''' <summary>
	''' Enumerates possible values of download operation for update files.
	''' </summary>
	''' <remarks>AutoUpdaterDownloadStatus enumeration complements and leverages the RADAutoUpdater v1.3.x.x.</remarks>
	Public Enum AutoUpdaterDownloadStatus
		''' <summary>
		''' Idle is fixed at 0, so a default status reads as Idle. Later members number on from it,
		''' so inserting or reordering one shifts the values of every member after it.
		''' </summary>
		Idle = 0 ' Initial value
		Initializing ' When actively overriding and setting up
		Initialized ' Overriding setup is complete
		NoCheckNeeded ' When checking for updates on startup is disabled
		NoUpdatesNeeded ' When user declined to update his system
		ExceptionOccurred ' When any unhandled exception occured
		Cancelled ' When user cancels process of updating
		''' <summary>
		''' The UpdateInfoFile members track the update XML download and the UpdateSetupFile members
		''' the setup download. Each has cancelled, failed, timed-out and success outcomes.
		''' </summary>
		DownloadingUpdateInfoFile ' When about to download Update XML
		DownloadUpdateInfoFileCancelled ' When cancelled the download of Update XML
		DownloadUpdateInfoFileFailed ' When updating Update XML has failed
		DownloadUpdateInfoFileTimedOut ' When the download of Update XML has timed out
		DownloadedUpdateInfoFile ' When successfully downloaded Update XML
		RequestingConfirmationFromUser ' when about to confirm from user to update the system or not
		DownloadingUpdateSetupFile ' when about to download Update Setup
		DownloadUpdateSetupFileCancelled ' When the download of Update Setup is cancelled
		DownloadUpdateSetupFileFailed ' When the download of Update Setup has failed
		DownloadUpdateSetupFileTimedOut ' When the download of Update Setup has timed out
		DownloadedUpdateSetupFile ' when update setup has been successfully downloaded
		UpgradeStarted ' when updating the system is about to begin
		UpgradeFailed ' when the upgrading the system has failed
		RestartingApplication ' When applying update and reseting application
		Checking ' While checking for updates
		Closing ' When the autoupdater closes
		Done = Closing ' The autoupdater has finished
		CheckingFirst24 ' While checking for the first time in 24 hours
		CheckingForUpdate ' While checking for a newer version
		UpdateAvailable ' When a newer version is available
		DownloadFinishedError ' When a finished download cannot be used
		ApplicationUpdated ' When the application has been updated
		FileInUse ' When the file to update is in use
	End Enum
End Namespace
