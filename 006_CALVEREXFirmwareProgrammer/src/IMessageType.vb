''' <summary>
''' Font and colour settings for a message style; IEchoableMessage adds an Echo flag on top of them.
''' </summary>
Public Interface IMessageType
	Property Font As Font
	Property Family As FontFamily
	Property Size As Single
	Property Style As FontStyle
	Property Color As Color
	Sub SetFont(font As Font, Optional forceAttributes As Boolean = False)
End Interface

Public Interface IEchoableMessage
	Inherits IMessageType
	Property Echo As Boolean
End Interface
