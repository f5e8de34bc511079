''' <summary>
''' An inclusive range of addresses. Contains accepts both Start and End.
''' </summary>
Public Class Range
    Implements IRange(Of Integer)

    Private _start As Integer
    Private _end As Integer

    ReadOnly Property Start As Integer
        Get
            Return _start
        End Get
    End Property

    ReadOnly Property [End] As Integer
        Get
            Return _end
        End Get
    End Property

    Public Sub New(ByVal start As Integer, ByVal [end] As Integer)
        _start = start
        _end = [end]
    End Sub

    Public Sub New(ByVal rangeString As String)
        Parse(rangeString)
    End Sub

    ''' <summary>
    ''' Accepts "a-b" or a single "a" (Start equals End). A bound with a "0x" prefix is hex, any
    ''' other is decimal: "0x38000-0x3F3FF", "0-4095".
    ''' </summary>
    Private Sub Parse(ByVal rangeString As String)
        Dim parts As String() = rangeString.Split("-"c)
        _start = ParseNumber(parts(0))
        _end = ParseNumber(parts(parts.Length - 1))
        ' Keeps Start <= End.
        If _start > _end Then
            Dim temp As Integer = _start
            _start = _end
            _end = temp
        End If
    End Sub

    Private Shared Function ParseNumber(ByVal s As String) As Integer
        s = s.Trim.ToLower
        If s.StartsWith("0x") Then
            Return Convert.ToInt32(s.Substring(2), 16)
        End If
        Return Integer.Parse(s)
    End Function

    Public Function Contains(ByVal value As Integer) As Boolean _
    Implements IRange(Of Integer).Contains
        Return (value >= Start AndAlso value <= [End])
    End Function

    ''' <summary>
    ''' formatString gets Start as {0} and End as {1}, e.g. "{0:X4}-{1:X4}".
    ''' </summary>
    Public Function GetRangeString(ByVal formatString As String) As String _
    Implements IRange(Of Integer).GetRangeString
        Return String.Format(formatString, Start, [End])
    End Function
End Class
