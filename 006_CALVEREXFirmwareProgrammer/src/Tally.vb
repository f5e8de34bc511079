''' <summary>
''' Counts every item added, but keeps only the first MaxItems of them in Items; the default
''' MaxItems of -1 keeps them all. Count does not follow Items.Count. Example: MaxItems 2 with five
''' Add calls gives Count 5 and two stored items. Replacing Items leaves Count unchanged.
''' </summary>
Public Class Tally(Of T)

    #Region "Members"

    Private _maxItems As Integer = -1
    Private _items As New List(Of T)
    Private _count As Integer = 0

    #End Region


    #Region "Properties"

    Public Property MaxItems() As Integer
        Get
            Return _maxItems
        End Get
        Set(ByVal value As Integer)
            _maxItems = value
        End Set
    End Property

    Public Property Items() As List(Of T)
        Get
            Return _items
        End Get
        Set(ByVal value As List(Of T))
            _items = value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _count
        End Get
    End Property

    #End Region


    #Region "Methods"

    Public Sub Add(ByVal item As T)
        If MaxItems = -1 OrElse _count < MaxItems Then
            Items.Add(item)
        End If
        _count += 1
    End Sub

    #End Region

End Class
