' Log severity levels ordered from Trace (0) up to Fatal (5).
Namespace Logging
	Public Enum LogLevel
		Trace
		Debug
		Info
		Warning
		[Error]
		Fatal
	End Enum
End Namespace
