''' <summary>
''' Holds one shared list of the targets that GetAll builds on first use.
''' </summary>
Public Class TargetCollection

    ''' <summary>
    ''' Singleton pattern.
    ''' </summary>
    ''' <remarks>Don't use this.  Use GetAll().</remarks>
    Private Shared _instance As TargetCollection
    Private Shared _list As IList(Of ITarget)

    ''' <summary>
    ''' Returns Nothing until GetAll or New has run at least once.
    ''' </summary>
    Public Shared ReadOnly Property Targets() As IList(Of ITarget)
        Get
            Return _list
        End Get
    End Property

    ''' <summary>
    ''' Creates a list of all of the targets.
    ''' </summary>
    Public Sub New()
        ' The list is Shared, so every New replaces the list that earlier callers got.
        _list = New List(Of ITarget)

        _list.Add(New TargetDS89C450)
        _list.Add(New TargetC8051F130)
    End Sub

    ''' <summary>
    ''' Gets a list of all of the targets.
    ''' </summary>
    Public Shared Function GetAll() As IList(Of ITarget)
        ' Only the first call builds the list; later calls return that same list.
        If _instance Is Nothing Then _instance = New TargetCollection

        Return _list
    End Function

End Class
