' Defines constant name strings that identify two logs and a grid log target.
Namespace Constants
Public Class ObjectNames

#Region " Constants "

  Public Const ApplicationLog As String = "ApplicationLog"
  Public Const SerialPortLog As String = "SerialPortLog"
  Public Const DataGridViewLogTarget As String = "DataGridViewLogTarget"

#End Region

End Class
End Namespace
