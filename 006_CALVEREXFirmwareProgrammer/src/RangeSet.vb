Imports System.Text

''' <summary>
''' A set of addresses held as a list of ranges.
''' </summary>
Public Class RangeSet
    Private _ranges As New List(Of Range)

    ''' <summary>
    ''' Creates a set with nothing in it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a set from comma-separated ranges, e.g. "0x0000-0x00FF, 0x0200-0x02FF".
    ''' </summary>
    Public Sub New(ByVal rangeString As String)
        For Each s As String In rangeString.Split(","c)
            If s.Trim <> "" Then _ranges.Add(New Range(s))
        Next
    End Sub

    Public ReadOnly Property Ranges As List(Of Range)
        Get
            Return _ranges
        End Get
    End Property

    Public Sub AddRange(ByVal range As Range)
        _ranges.Add(range)
    End Sub

    ''' <summary>
    ''' The addresses of this set that are in no range of other, as ranges in this set's order.
    ''' </summary>
    Public Function Difference(ByVal other As RangeSet) As RangeSet
        Dim result As New RangeSet
        For Each r As Range In _ranges
            Dim pieces As New List(Of Range) From {r}
            For Each cut As Range In other.Ranges
                Dim remaining As New List(Of Range)
                For Each p As Range In pieces
                    If cut.End < p.Start OrElse cut.Start > p.End Then
                        remaining.Add(p)
                    Else
                        If cut.Start > p.Start Then remaining.Add(New Range(p.Start, cut.Start - 1))
                        If cut.End < p.End Then remaining.Add(New Range(cut.End + 1, p.End))
                    End If
                Next
                pieces = remaining
            Next
            result.Ranges.AddRange(pieces)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Joins each range's string with rangeSep. The separator goes only between ranges.
    ''' </summary>
    Public Function GetRangeString(ByVal rangeSep As String, ByVal formatString As String) As String
        Dim sb As New StringBuilder
        For Each r As Range In _ranges
            If sb.Length > 0 Then sb.Append(rangeSep)
            sb.Append(r.GetRangeString(formatString))
        Next
        Return sb.ToString
    End Function
End Class
