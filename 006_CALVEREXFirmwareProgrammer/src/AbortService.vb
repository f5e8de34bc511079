' Keeps one shared, process-wide table of named observer collections. Callers create a collection
' by name before fetching or removing it. Fetching or removing an unknown name throws
' ArgumentException, while creating a name that already exists hands back the collection already
' stored.
Imports ELLARIO.Utility.DesignPatterns

Public Class AbortService
    Private Shared _registry As New ObserverRegistry

    Public Shared Function GetRegistry(ByVal name As String) As ObserverCollection
        If _registry.ContainsKey(name) Then
            Return _registry(name)
        Else
            Throw New ArgumentException(String.Format("The registry does not exist ('{0}')", name))
        End If
    End Function

    Public Shared Function CreateRegistry(ByVal name As String) As ObserverCollection
        If Not _registry.ContainsKey(name) Then
            _registry.Add(name, New ObserverCollection)
            Return _registry(name)
        Else
            Return _registry(name)
        End If
    End Function

    Public Shared Sub Remove(ByVal name As String)
        If _registry.ContainsKey(name) Then
            _registry.Remove(name)
        Else
            Throw New ArgumentException(String.Format("The registry does not exist ('{0}')", name))
        End If
    End Sub
End Class
