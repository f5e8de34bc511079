' Contract for snapshotting settings into a clone that is restored or discarded, plus settings
' upgrade.
Namespace Settings
	Public Interface ISettingsCloner
		Sub MakeClone(ByVal exclude As String())
		Sub DestroyClone()
		Sub RestoreClone()
		Sub DoUpgradeIfNeeded()
		Sub Upgrade()
	End Interface
End Namespace
