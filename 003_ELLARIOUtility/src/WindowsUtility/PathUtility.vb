Imports System
Imports System.Text
Imports System.Runtime.InteropServices


Namespace WindowsUtility
Public Module PathUtility
  
  ''' <summary>
  ''' Auto lets the runtime pick the ANSI or Unicode export to match how the StringBuilder is
  ''' marshaled.
  ''' </summary>
  Private Declare Auto Function GetShortPathName Lib "kernel32.dll" (ByVal path As String, _
    ByVal shortPath As StringBuilder, ByVal shortPathLength As Integer) As Integer

  Private Declare Auto Function GetLongPathName Lib "kernel32.dll" (ByVal path As String, _
    ByVal longPath As StringBuilder, ByVal longPathLength As Integer) As Integer

  Public Function GetShortPath(ByVal path As String) As String
    
    ' Capacity goes in as the length, so the API writes at most 255 characters into this buffer.
    Dim shortPath As New StringBuilder(255)
    Try
      GetShortPathName(path, shortPath, shortPath.Capacity)
    Catch ex As TypeLoadException
      ' No kernel32 (Mono on Linux): paths there have no short or long forms.
      Return path
    End Try
    Console.WriteLine(shortPath.ToString())
    Return shortPath.ToString()

  End Function

  Public Function GetLongPath(ByVal path As String) As String
    
    Dim longPath As New StringBuilder(255)
    Try
      GetLongPathName(path, longPath, longPath.Capacity)
    Catch ex As TypeLoadException
      ' No kernel32 (Mono on Linux): paths there have no short or long forms.
      Return path
    End Try
    Console.WriteLine(longPath.ToString())
    Return longPath.ToString()

  End Function
  
End Module
End Namespace
