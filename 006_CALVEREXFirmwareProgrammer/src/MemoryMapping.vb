''' <summary>
''' Translates an address from one range to another by keeping its offset from each range's start:
''' with MapFromRange starting at 0x2000 and MapToRange at 0x0000, address 0x2010 maps to 0x0010.
''' Only CanMap tests MapFromRange.
''' </summary>
Public Class MemoryMapping
    Public MapFromRange As Range
    Public MapToRange As Range

    Public Sub New(mapFromRange As Range, mapToRange As Range)
        Me.MapFromRange = mapFromRange
        Me.MapToRange = mapToRange
    End Sub

    Public Sub New(mapFromRange As String, mapToRange As String)
        Me.MapFromRange = New Range(mapFromRange)
        Me.MapToRange = New Range(mapToRange)
    End Sub

    Public Function CanMap(address As Integer) As Boolean
        Dim rv As Boolean
        If MapFromRange.Contains(address) Then
            rv = True
        End If
        Return rv
    End Function

    Public Function GetMappedAddress(address As Integer) As Integer
        Dim relativeAddress = address - Me.MapFromRange.Start
        Return Me.MapToRange.Start + relativeAddress
    End Function
End Class
