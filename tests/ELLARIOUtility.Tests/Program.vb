Imports System.IO
Imports ELLARIO.Utility.ApplicationUtility

''' <summary>
''' Entry point used when a test runs this assembly in its own AppDomain, where it is the entry
''' assembly the way a program's exe is: extracts an embedded file and writes its path to args(0).
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        EmbeddedResources.Path = args(1)
        File.WriteAllText(args(0), EmbeddedResources.ExtractResource("sample.txt", "sample.txt"))
        Return 0
    End Function
End Module
