Imports System.Configuration

Namespace Settings
''' <summary>
''' Keeps a copy of setting values so that they can be put back, for example when a dialog is
''' cancelled.
''' </summary>
Public Class SettingsCloner

    Private ReadOnly _values As SettingsPropertyValueCollection
    Private _clone As Dictionary(Of String, Object)

    Public Sub New(ByVal values As SettingsPropertyValueCollection)
        _values = values
    End Sub

    ''' <summary>
    ''' Copies every value except those named in exclude.
    ''' </summary>
    Public Sub MakeClone(ByVal exclude() As String)
        _clone = New Dictionary(Of String, Object)
        For Each value As SettingsPropertyValue In _values
            If exclude IsNot Nothing AndAlso Array.IndexOf(exclude, value.Name) >= 0 Then Continue For
            _clone.Add(value.Name, CopyOf(value.PropertyValue))
        Next
    End Sub

    ''' <summary>
    ''' Puts the copied values back.
    ''' </summary>
    Public Sub RestoreClone()
        If _clone Is Nothing Then Return
        For Each entry As KeyValuePair(Of String, Object) In _clone
            _values(entry.Key).PropertyValue = CopyOf(entry.Value)
        Next
    End Sub

    Public Sub DestroyClone()
        _clone = Nothing
    End Sub

    Private Shared Function CopyOf(ByVal value As Object) As Object
        Dim cloneable As ICloneable = TryCast(value, ICloneable)
        If cloneable IsNot Nothing AndAlso Not TypeOf value Is String Then Return cloneable.Clone()
        Return value
    End Function

End Class
End Namespace
