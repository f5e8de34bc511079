' Maps response strings to a status, a message and optional display text, and shows a response in
' a DisplayBox according to that status. HexRecordStatusCollection is a DictionaryBase keyed by
' the response string. Its validation hooks reject keys that are not String and values that are
' not HexRecordResponseCode. Each HexRecordResponseCode is stored under its own Response. Its
' Display method picks the message type from Status and expands its PreDisplay template.
Imports System.Collections.Generic

Namespace IntelHexRecords
Public Class HexRecordStatusCollection : Inherits DictionaryBase

    ''' <summary>
    ''' Returns the base class's dictionary view, so changes made through it still pass the
    ''' OnInsert, OnSet, OnRemove and OnValidate checks.
    ''' </summary>
    Public ReadOnly Property Responses() As System.Collections.IDictionary
        Get
            Return Dictionary
        End Get
    End Property

    Public Overloads Sub Add(ByVal response As String, ByVal status As HexRecordStatus, ByVal message As String)
        Add(New HexRecordResponseCode(response, status, message))
    End Sub

    Public Overloads Sub Add(ByVal response As String, ByVal status As HexRecordStatus, ByVal message As String, ByVal display As String)
        Add(New HexRecordResponseCode(response, status, message, display))
    End Sub

    Default Public Property Item(ByVal key As String) As HexRecordResponseCode
        Get
            ' A missing key gives Nothing, because the underlying Hashtable returns Nothing for
            ' unknown keys.
            Return DirectCast(Dictionary.Item(key), HexRecordResponseCode)
        End Get
        Set(ByVal value As HexRecordResponseCode)
            Dictionary.Item(key) = value
        End Set
    End Property

    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property

    ''' <summary>
    ''' Adding a key that is already present throws ArgumentException from the underlying Hashtable.
    ''' </summary>
    Public Overloads Sub Add(ByVal key As String, ByVal value As HexRecordResponseCode)
        Dictionary.Add(key, value)
    End Sub

    Public Overloads Sub Add(ByVal response As HexRecordResponseCode)
        ' Keys the entry by its own Response, so two codes with the same Response cannot both be
        ' added.
        Add(response.Response, response)
    End Sub

    Public Overloads Function Contains(ByVal key As String) As Boolean
        Return Dictionary.Contains(key)
    End Function

    Public Overloads Sub Remove(ByVal key As String)
        Dictionary.Remove(key)
    End Sub

    ''' <summary>
    ''' Runs before an entry is stored. Either wrong type raises ArgumentException and nothing is
    ''' added.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal key As Object, ByVal value As Object)
        If (Not GetType(String).IsAssignableFrom(key.GetType())) Then
            Throw New ArgumentException("key must be of type String.", "key")
        Else
            Dim keyString As String = CStr(key)
        End If
        If (Not GetType(HexRecordResponseCode).IsAssignableFrom(value.GetType())) Then
            Throw New ArgumentException("value must be of type HexRecordResponseCode.", "value")
        Else
            Dim valueCustom As HexRecordResponseCode = DirectCast(value, HexRecordResponseCode)
        End If
    End Sub

    Protected Overrides Sub OnRemove(ByVal key As Object, ByVal value As Object)
        If (Not GetType(String).IsAssignableFrom(key.GetType())) Then
            Throw New ArgumentException("key must be of type String.", "key")
        Else
            Dim keyString As String = CStr(key)
        End If
    End Sub


    ''' <summary>
    ''' Replacing an entry through Item gets the same type checks as adding one.
    ''' </summary>
    Protected Overrides Sub OnSet(ByVal key As Object, ByVal oldValue As Object, ByVal newValue As Object)
        If (Not GetType(String).IsAssignableFrom(key.GetType())) Then
            Throw New ArgumentException("key must be of type String.", "key")
        Else
            Dim keyString As String = CStr(key)
        End If
        If (Not GetType(HexRecordResponseCode).IsAssignableFrom(newValue.GetType())) Then
            Throw New ArgumentException("newValue must be of type HexRecordResponseCode.", "newValue")
        Else
            Dim newValueCustom As HexRecordResponseCode = DirectCast(newValue, HexRecordResponseCode)
        End If
    End Sub

    ''' <summary>
    ''' DictionaryBase also calls this before insert, set and remove, so those paths are checked
    ''' twice.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal key As Object, ByVal value As Object)
        If (Not GetType(String).IsAssignableFrom(key.GetType())) Then
            Throw New ArgumentException("key must be of type String.", "key")
        Else
            Dim keyString As String = CStr(key)
        End If
        If (Not GetType(HexRecordResponseCode).IsAssignableFrom(value.GetType())) Then
            Throw New ArgumentException("value must be of type HexRecordResponseCode.", "value")
        Else
            Dim valueCustom As HexRecordResponseCode = DirectCast(value, HexRecordResponseCode)
        End If
    End Sub
End Class

''' <summary>
''' One known response: the Response key, the Status that selects the message type, Message, and
''' PreDisplay, an optional display template.
''' </summary>
Public Class HexRecordResponseCode
    Public Response As String
    Public Status As HexRecordStatus
    Public Message As String
    Public PreDisplay As String
    Public Sub New(ByVal response As String, ByVal status As HexRecordStatus, ByVal message As String)
        Me.Response = response
        Me.Status = status
        Me.Message = message
        ' An empty PreDisplay means Display shows the raw response unchanged.
        Me.PreDisplay = ""
    End Sub

    Public Sub New(ByVal response As String, ByVal status As HexRecordStatus, ByVal message As String, ByVal display As String)
        Me.Response = response
        Me.Status = status
        Me.Message = message
        Me.PreDisplay = display
    End Sub

    Public Sub Display(ByVal box As DisplayBox, ByVal response As String)
        Dim displayText As String = PreDisplay
        ' ProgrammedOk stays in place for any Status not named in the cases below.
        Dim type As MessageType = MessageTypes.ProgrammedOk
        Select Case Status
            Case HexRecordStatus.Ok
                type = MessageTypes.ProgrammedOk
            Case HexRecordStatus.Warning, HexRecordStatus.Skipped
                type = MessageTypes.ProgramWarningMessage
            Case HexRecordStatus.Error
                type = MessageTypes.ProgramErrorMessage

        End Select

        If displayText = "" Then
            box.Display(type, response)
        Else
            ' Visual Basic strings have no escape sequences, so "\n" here is two literal
            ' characters. A leading pair first asks the box for a fresh line and is then removed.
            ' Any remaining pairs become CR LF.
            If displayText.StartsWith("\n") Then
                box.DisplayLineIfNeeded()
                displayText = displayText.Substring(2, displayText.Length - 2)
            End If
            displayText = displayText.Replace("\n", ControlChars.CrLf)
            ' Worked case: PreDisplay "\nFailed: {response}" with response "E5" calls
            ' DisplayLineIfNeeded and shows "Failed: E5".
            displayText = displayText.Replace("{response}", response)

            box.Display(type, displayText)
        End If

    End Sub
End Class
End Namespace
