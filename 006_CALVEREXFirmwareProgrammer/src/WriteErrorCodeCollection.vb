''' <summary>
''' Counts write failures per WriteErrorCode and keeps a few sample WriteOp objects for each code.
''' The Item indexer returns 0 for a code that has no entry, so any code can be read without
''' checking first. AddError adds numFailures to the count and appends op to that code's list in
''' ErrorOps, which is created on first use. The base indexer it increments through throws
''' KeyNotFoundException when the code has no entry, which is why WriteOp adds the key first. Merge
''' walks every enum value and, for each code with a positive count in result, adds that count and
''' appends result itself. A list accepts a new op while it holds MAX_ERROR_OPS or fewer, so it can
''' reach six entries.
''' </summary>
Public Class WriteErrorCodeCollection
    Inherits Dictionary(Of WriteErrorCode, Integer)

    Public Const MAX_ERROR_OPS = 5

    Private _errorOps As Dictionary(Of WriteErrorCode, List(Of WriteOp))
    Public Property ErrorOps As Dictionary(Of WriteErrorCode, List(Of WriteOp))
        Get
            Return Me._errorOps
        End Get
        Set(value As Dictionary(Of WriteErrorCode, List(Of WriteOp)))
            Me._errorOps = value
        End Set
    End Property

    Default Public Overloads ReadOnly Property Item(index As WriteErrorCode) As Integer
        Get
            Dim rv As Integer
            If ContainsKey(index) Then
                rv = MyBase.Item(index)
            End If
            Return rv
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Merge(result As WriteOp)
        For Each code As WriteErrorCode In [Enum].GetValues(GetType(WriteErrorCode))
            CheckMergeErrorType(result, code)
        Next
    End Sub

    Private Sub CheckMergeErrorType(result As WriteOp, code As WriteErrorCode)
        If result.ErrorCodes.ContainsKey(code) AndAlso result.ErrorCodes(code) > 0 Then
            If Not ContainsKey(code) Then
                Add(code, 0)
            End If
            MyBase.Item(code) += result.ErrorCodes(code)
            If result.ErrorOps Is Nothing Then Return
            If Not result.ErrorOps.ContainsKey(code) Then Return
            If result.ErrorOps(code).Count = 0 Then Return

            If _errorOps Is Nothing Then
                _errorOps = New Dictionary(Of WriteErrorCode, List(Of WriteOp))
            End If
            If Not Me.ErrorOps.ContainsKey(code) Then
                _errorOps.Add(code, New List(Of WriteOp))
            End If
            If _errorOps(code).Count <= MAX_ERROR_OPS Then
                _errorOps(code).Add(result)
            End If
        End If
    End Sub


    Public Sub AddError(code As WriteErrorCode, op As WriteOp, numFailures As Integer)
        MyBase.Item(code) += numFailures
        If _errorOps Is Nothing Then
            _errorOps = New Dictionary(Of WriteErrorCode, List(Of WriteOp))
        End If
        If Not Me.ErrorOps.ContainsKey(code) Then
            _errorOps.Add(code, New List(Of WriteOp))
        End If
        If _errorOps(code).Count <= MAX_ERROR_OPS Then
            _errorOps(code).Add(op)
        End If
    End Sub

End Class
