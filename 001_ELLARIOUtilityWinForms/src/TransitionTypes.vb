''' <summary>
''' Named transition curves, numbered from zero in declared order.
''' </summary>
Public Enum TransitionTypes
#Region "System default"
Acceleration
Bounce
CriticalDamping
Deceleration
EaseInEaseOut
Flash
Linear
ThrowAndCatch
UserDefined
#End Region
End Enum
