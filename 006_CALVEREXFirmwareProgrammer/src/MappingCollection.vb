''' <summary>
''' Ordered list of MemoryMapping entries that translates addresses; a bank is added as an identity
''' mapping of its own range, or a mapping is built from two range strings. Lookups scan the whole
''' list on every call.
''' </summary>
Public Class MappingCollection
    Inherits List(Of MemoryMapping)
    Public Sub New()
    End Sub
    Public Sub New(ByVal banks As MemoryBank())
        For Each b As MemoryBank In banks
            Add(b)
        Next
    End Sub
    Public Function CanMap(ByVal address As Integer) As Boolean
        For Each m As MemoryMapping In Me
            If m.CanMap(address) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The loop does not stop at a match, so the last mapping that accepts the address is returned,
    ''' letting later entries override earlier ones.
    ''' </summary>
    Public Function GetMapping(ByVal address As Integer) As MemoryMapping
        Dim targetMapping As MemoryMapping = Nothing
        For Each m As MemoryMapping In Me
            If m.CanMap(address) Then targetMapping = m
        Next
        If targetMapping Is Nothing Then Return Nothing
        Return targetMapping
    End Function

    Public Function GetMappedAddress(ByVal address As Integer) As Integer
        Dim mapping As MemoryMapping = GetMapping(address)
        If mapping IsNot Nothing Then Return mapping.GetMappedAddress(address)
        ' An unmapped address returns 0, the same value as a real mapping to address 0.
        Return 0
    End Function

    Public Overloads Sub Add(ByVal bank As MemoryBank)
        Dim range As New Range(bank.StartAddress, bank.EndAddress)
        Add(New MemoryMapping(range, range))
    End Sub
    Public Overloads Sub Add(ByVal mapFromRange As String, ByVal mapToRange As String)
        Add(New MemoryMapping(mapFromRange, mapToRange))
    End Sub

End Class
