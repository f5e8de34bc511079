' An IObserver that additionally exposes a parameterless Abort method.
Imports ELLARIO.Utility.DesignPatterns

Public Interface IAbortable
	Inherits IObserver

	Sub Abort()
End Interface
