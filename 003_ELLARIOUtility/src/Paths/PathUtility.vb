Imports System.IO

Namespace Paths
Public Module PathUtility

    ''' <summary>
    ''' Joins the parts into one path and, when createDirs is True, creates every folder of it
    ''' that does not exist yet.
    ''' </summary>
    Public Function Combine(ByVal createDirs As Boolean, ByVal ParamArray parts() As String) As String
        Dim result As String = String.Empty
        For Each part As String In parts
            result = Path.Combine(result, part)
        Next
        If createDirs AndAlso Not Directory.Exists(result) Then Directory.CreateDirectory(result)
        Return result
    End Function

End Module
End Namespace
