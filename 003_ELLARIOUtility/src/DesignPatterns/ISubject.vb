' Declares the subject role: an event whose handlers receive the subject that raised it.
Namespace DesignPatterns
	Public Interface ISubject
		Delegate Sub NotificationHandler(ByVal sender As ISubject)
		Event NotifyEvent As NotificationHandler
	End Interface
End Namespace
