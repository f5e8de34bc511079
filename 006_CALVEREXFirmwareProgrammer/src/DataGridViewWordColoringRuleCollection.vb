''' <summary>
''' Stores word-coloring rules in insertion order as a typed CollectionBase wrapper. The target
''' exposes one instance through WordColoringRules so NLog configuration can fill it. The shadowing
''' GetEnumerator returns the nested Enumerator, letting For Each yield typed rules directly.
''' </summary>
Public Class DataGridViewWordColoringRuleCollection
    Inherits CollectionBase

    Public Sub New()
    End Sub

    Public Sub New(ByVal items As DataGridViewWordColoringRule())
        AddRange(items)
    End Sub

    Public Sub New(ByVal items As DataGridViewWordColoringRuleCollection)
        AddRange(items)
    End Sub

    ''' <summary>
    ''' Adds items one at a time in array order. A Nothing array raises NullReferenceException when
    ''' the loop starts.
    ''' </summary>
    Public Overridable Sub AddRange(ByVal items As DataGridViewWordColoringRule())
        For Each item As DataGridViewWordColoringRule In items
            List.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' The source must be a different collection. Enumerating this one while adding to it makes the
    ''' wrapped enumerator throw on the next MoveNext.
    ''' </summary>
    Public Overridable Sub AddRange(ByVal items As DataGridViewWordColoringRuleCollection)
        For Each item As DataGridViewWordColoringRule In items
            List.Add(item)
        Next
    End Sub

    Public Overridable Sub Add(ByVal value As DataGridViewWordColoringRule)
        List.Add(value)
    End Sub

    Public Overridable Function Contains(ByVal value As DataGridViewWordColoringRule) As Boolean
        Return List.Contains(value)
    End Function

    Public Overridable Function IndexOf(ByVal value As DataGridViewWordColoringRule) As Integer
        Return List.IndexOf(value)
    End Function

    Public Overridable Sub Insert(ByVal index As Integer, ByVal value As DataGridViewWordColoringRule)
        List.Insert(index, value)
    End Sub

    ''' <summary>
    ''' Index must be within 0 to Count - 1. The setter replaces in place through CollectionBase,
    ''' which rejects a Nothing value.
    ''' </summary>
    Default Public Overridable Property Item(ByVal index As Integer) As DataGridViewWordColoringRule
        Get
            Return DirectCast(List(index), DataGridViewWordColoringRule)
        End Get
        Set(ByVal value As DataGridViewWordColoringRule)
            List(index) = value
        End Set
    End Property

    Public Overridable Sub Remove(ByVal value As DataGridViewWordColoringRule)
        List.Remove(value)
    End Sub

    Public Overridable Shadows Function GetEnumerator() As Enumerator
        Return New Enumerator(Me)
    End Function

    ''' <summary>
    ''' Wraps CollectionBase's enumerator, with MoveNext and Reset delegated unchanged. Both Current
    ''' properties return the same object, typed as a word-coloring rule.
    ''' </summary>
    Public Class Enumerator
        Implements IEnumerator

        Private wrapped As IEnumerator

        Public Sub New(ByVal collection As DataGridViewWordColoringRuleCollection)
            wrapped = DirectCast(collection, CollectionBase).GetEnumerator()
        End Sub

        Public ReadOnly Property Current() As DataGridViewWordColoringRule
            Get
                Return DirectCast(wrapped.Current, DataGridViewWordColoringRule)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return DirectCast(wrapped.Current, DataGridViewWordColoringRule)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return wrapped.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            wrapped.Reset()
        End Sub
    End Class
End Class
