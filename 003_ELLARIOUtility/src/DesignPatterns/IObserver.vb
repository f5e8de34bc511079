' Declares the observer role: a single callback that receives whoever sent the notification.
Namespace DesignPatterns
	Public Interface IObserver
		Sub Notify(ByVal sender As Object)
	End Interface
End Namespace
