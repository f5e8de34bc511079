''' <summary>
''' Event arguments that carry one value of any type.
''' </summary>
Public Class EventArgs(Of T)
    Inherits System.EventArgs

    Private _data As T

    Public Sub New(ByVal data As T)
        _data = data
    End Sub

    Public ReadOnly Property Data() As T
        Get
            Return _data
        End Get
    End Property
End Class

''' <summary>
''' Event arguments that carry a value and hand a result back to the raiser.
''' </summary>
Public Class EventArgsResult(Of TData, TResult)
    Inherits EventArgs(Of TData)

    Private _result As TResult

    Public Sub New(ByVal data As TData)
        MyBase.New(data)
    End Sub

    Public Property Result() As TResult
        Get
            Return _result
        End Get
        Set(ByVal value As TResult)
            _result = value
        End Set
    End Property
End Class
