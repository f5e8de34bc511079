Namespace DesignPatterns
''' <summary>
''' The observers registered with one subject; Notify passes the sender on to each of them.
''' </summary>
Public Class ObserverCollection

    Private ReadOnly _observers As New List(Of IObserver)

    Public Sub Register(ByVal observer As IObserver)
        SyncLock _observers
            If Not _observers.Contains(observer) Then _observers.Add(observer)
        End SyncLock
    End Sub

    Public Sub Unregister(ByVal observer As IObserver)
        SyncLock _observers
            _observers.Remove(observer)
        End SyncLock
    End Sub

    Public Sub Notify(ByVal sender As Object)
        Dim observers() As IObserver
        ' A copy, so an observer may unregister itself while being notified.
        SyncLock _observers
            observers = _observers.ToArray()
        End SyncLock
        For Each observer As IObserver In observers
            observer.Notify(sender)
        Next
    End Sub

End Class

''' <summary>
''' Observer collections looked up by name.
''' </summary>
Public Class ObserverRegistry
    Inherits Dictionary(Of String, ObserverCollection)
End Class
End Namespace
