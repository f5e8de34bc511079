' Keeps one process-wide registry of Operation objects keyed by their Key, created by Start and
' torn down by Stop, with shared helpers that act on that single instance. Add, Remove and
' ShowOperations dereference the instance, so Start must run first. A separate table holds an
' OperationResult decision for each named manager, and each manager starts at Pending. Stop clears
' the registry, the key counter and these decisions together.
Imports System.Xml.Serialization

Namespace Actions
Public Class OperationManager
    Inherits SerializableDictionary(Of String, Operation)

    Private Shared _instance As OperationManager
    Private Shared _keyCounter As Int32
    Private Shared _decisions As Dictionary(Of String, OperationResult)


    Private Shared _rememberedResult As OperationResult


    Public Shared Function GetInstance() As OperationManager
        Return _instance
    End Function

    ''' <summary>
    ''' Only one instance may exist, so a second Start without a Stop in between throws instead of
    ''' discarding the registered operations.
    ''' </summary>
    Public Shared Sub Start()
        If Not (_instance Is Nothing) Then
            Throw New InvalidOperationException("An instance of the OperationManager is already running.")
        End If
        _instance = New OperationManager
    End Sub

    ''' <summary>
    ''' Calling Stop when nothing runs does nothing. Resetting the counter means keys handed out
    ''' after the next Start begin again at 1.
    ''' </summary>
    Public Shared Sub [Stop]()
        If _instance Is Nothing Then Return
        _instance.Clear()
        _keyCounter = 0
        ResetDecisions()
        _instance = Nothing
    End Sub

    Public Shared Sub ShowOperations()
        If _instance.Count <= 0 Then
            Exit Sub
        End If

        Dim frm As New OperationManagerResultsBox
        frm.Show()

    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a key already present, so each operation needs a distinct Key, such
    ''' as one drawn from GetNextKey.
    ''' </summary>
    Public Overloads Shared Sub Add(ByVal op As Operation)
        _instance.Add(op.Key, op)
    End Sub

    Public Overloads Shared Sub Remove(ByVal op As Operation)
        _instance.Remove(op.Key)
    End Sub

    Public Shared Function GetNextKey() As Int32
        _keyCounter += 1
        Return _keyCounter
    End Function

    ''' <summary>
    ''' Treats "None" and the empty string as meaning no manager.
    ''' </summary>
    Public Shared Function HasManager(ByVal managerName As String) As Boolean
        Return Not (managerName = "None" OrElse managerName = "")
    End Function

#Region "OPERATION DECISION STATUS HANDLING"

    Private Shared Sub GuardDecisions()
        If _decisions Is Nothing Then
            _decisions = New Dictionary(Of String, OperationResult)
        End If
    End Sub

    Private Shared Sub GuardDecisions(ByVal managerName As String)
        If Not HasManager(managerName) Then Exit Sub
        GuardDecisions()
        If Not _decisions.ContainsKey(managerName) Then _decisions.Add(managerName, OperationResult.Pending)
    End Sub

    Public Shared Function GetDecision(ByVal managerName As String) As OperationResult
        GuardDecisions(managerName)
        Return _decisions(managerName)
    End Function

    ''' <summary>
    ''' Pending is never stored, so once a manager has a decision only ResetDecisions or Stop brings
    ''' it back to Pending.
    ''' </summary>
    Public Shared Sub SetDecision(ByVal managerName As String, ByVal result As OperationResult)
        If result = OperationResult.Pending Then Exit Sub
        GuardDecisions(managerName)
        _decisions(managerName) = result
    End Sub

    Public Shared Sub ResetDecisions()
        If _decisions Is Nothing Then Exit Sub
        _decisions.Clear()
    End Sub

#End Region

End Class
End Namespace
