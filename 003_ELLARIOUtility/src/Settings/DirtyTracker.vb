Imports System.ComponentModel

Namespace Settings
''' <summary>
''' Holds whether a settings object has changed since it was last marked clean, and raises
''' DirtyChanged when that flag changes.
''' </summary>
Public Class DirtyTracker
    Implements IDirtyTracker

    Private _isDirty As Boolean

    Public Event DirtyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements IDirtyTracker.DirtyChanged

    ''' <summary>
    ''' Any property change of settings marks it dirty.
    ''' </summary>
    Public Sub New(ByVal settings As INotifyPropertyChanged)
        If settings IsNot Nothing Then AddHandler settings.PropertyChanged, AddressOf Settings_PropertyChanged
    End Sub

    Public Property IsDirty() As Boolean Implements IDirtyTracker.IsDirty
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            If _isDirty = value Then Return
            _isDirty = value
            RaiseEvent DirtyChanged(Me, New PropertyChangedEventArgs("IsDirty"))
        End Set
    End Property

    Private Sub Settings_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        IsDirty = True
    End Sub

End Class
End Namespace
