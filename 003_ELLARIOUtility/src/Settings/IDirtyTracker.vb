' Contract for objects that flag unsaved changes and raise an event when that flag changes.
Imports System.ComponentModel

Namespace Settings
	Public Interface IDirtyTracker
		Property IsDirty() As Boolean
		Event DirtyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
	End Interface
End Namespace
