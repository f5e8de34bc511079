''' <summary>
''' Holds the bank index and start and end addresses of the firmware header text that ChipMemory
''' parses for build details.
''' </summary>
Public Class HeaderDefinition
    Public BitArchitecture As BitArchitecture
    Public Start As Integer
    Public [End] As Integer
    Public Bank As Integer
    Public Sub New(ByVal bank As Integer, ByVal start As Integer, ByVal [end] As Integer)
        Me.Start = start
        Me.End = [end]
        Me.Bank = bank
    End Sub
End Class
