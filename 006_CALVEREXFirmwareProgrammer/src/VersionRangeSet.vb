' Holds a list of VersionRange entries, usually parsed from comma-separated text, and tracks
' overall Start and End bounds across them. Contains checks each range in turn, and GetRangeString
' joins each range's display text. GetAutoFormattedNumber uses the set's largest version to choose
' zero padding. The parameterless constructor seeds the bounds with 0.0 and 999.0, which Parse
' treats as not yet set.
Imports System.Text

''' <summary>
''' Provides a common way to represent a set of version numbers as
''' sets of ranges.
''' </summary>
Public Class VersionRangeSet

  Private _start As Version
  Private _end As Version
  Private _ranges As List(Of VersionRange)
  Private _string As String = ""

  ''' <summary>
  ''' Creates a new range with nothing in it.
  ''' </summary>
  Public Sub New()
    _start = VersionRange.MinValue
    _end = VersionRange.MaxValue
    _ranges = New List(Of VersionRange)
  End Sub

  ''' <summary>
  ''' Creates a version range from the given range set string
  ''' </summary>
  ''' <param name="rangeString">
  ''' The range string.  Typically this is something like:
  ''' "1-22, 23-33".
  ''' </param>
  Public Sub New(ByVal rangeString As String)
    Me.New()
    Parse(rangeString)
  End Sub

  Public Sub New(ByVal start As String, ByVal [end] As String)
    Me.New(New Version(start), New Version([end]))
  End Sub

  Public Sub New(ByVal start As Version, ByVal [end] As Version)
    _start = start
    _end = [end]
    _ranges = New List(Of VersionRange)
    ' This constructor starts with one range, so Count is 1.
    _ranges.Add(New VersionRange(start, [end]))
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return _ranges.Count
    End Get
  End Property

  Public ReadOnly Property Ranges As List(Of VersionRange)
    Get
      Return _ranges
    End Get
  End Property

  ''' <summary>
  ''' Replacing an entry does not recompute Start or End.
  ''' </summary>
  Default Public Property Item(index As Integer) As VersionRange
    Get
      Return _ranges(index)
    End Get
    Set(value As VersionRange)
      _ranges(index) = value
    End Set
  End Property

  Public ReadOnly Property Start As Version
    Get
      Return _start
    End Get
  End Property

  Public ReadOnly Property [End] As Version
    Get
      Return _end
    End Get
  End Property

  Public Sub Parse(ByVal rangeString As String)
    _string = rangeString
    ' Spaces are removed before splitting, so "1.0-2.0, 3.0-4.0" gives two pieces. An empty piece
    ' reaches VersionRange and fails when it is parsed as a Version.
    rangeString = rangeString.Replace(" ", "")
    Dim rangeStrings As String() = rangeString.Trim.Split(","c)
    Dim v As VersionRange
    For Each s As String In rangeStrings
      v = New VersionRange(s)

      ' Bounds still equal to the seed limits are replaced outright by the first range and only
      ' widened after that, so the example above ends with Start 1.0 and End 4.0.
      If _end = VersionRange.MaxValue Then
        _end = v.End
      ElseIf v.End > _end Then
        _end = v.End
      End If

      If _start = VersionRange.MinValue Then
        _start = v.Start
      ElseIf v.Start < _start Then
        _start = v.Start
      End If

      _ranges.Add(v)
    Next
  End Sub

  ''' <summary>
  ''' An empty set contains nothing.
  ''' </summary>
  Public Function Contains(ByVal value As Version) As Boolean
    For Each v As VersionRange In _ranges
      If v.Contains(value) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Bounds are only widened, so on a set made by New() they stay at 0.0 and 999.0.
  ''' </summary>
  Public Sub AddRange(ByVal range As VersionRange)
    Ranges.Add(range)
    If Me.Start > range.Start Then
      _start = range.Start
    End If
    If Me.End < range.End Then
      _end = range.End
    End If
  End Sub

  Public Shared Function GetAutoFormattedNumber(ByVal value As Integer, ByVal rangeString As String) As String
    Dim rangeSet As New VersionRangeSet(rangeString)
    ' The comparison is by version value, not text length. "1.0-2.0, 3.5-10.0" picks 10.0, whose
    ' four characters select D4, so 7 formats as "0007". A range ending at 999.0 gives five
    ' characters and no padding.
    Dim mostChars As Version = VersionRange.MinValue
    For Each r As VersionRange In rangeSet.Ranges
      If r.Start > mostChars Then
        mostChars = r.Start
      End If
      If r.End > mostChars Then
        mostChars = r.End
      End If
    Next

    Dim digitCt As Integer = mostChars.ToString.Length
    Dim pInfo As String = ""
    Select Case digitCt
      Case 1
        pInfo = "{0:D1}"
      Case 2
        pInfo = "{0:D2}"
      Case 3
        pInfo = "{0:D3}"
      Case 4
        pInfo = "{0:D4}"
      Case Else
        pInfo = "{0}"
    End Select
    Return String.Format(pInfo, value)
  End Function

  ''' <summary>
  ''' formatString is passed through to each range, and the separator goes only between entries.
  ''' </summary>
  Public Function GetRangeString(ByVal rangeSep As String, ByVal formatString As String) As String
    Dim sb As New StringBuilder
    Dim ct As Integer = 0
    For Each r As VersionRange In Ranges
      If ct > 0 Then sb.Append(rangeSep)
      sb.Append(r.GetRangeString(formatString))
      ct += 1
    Next
    Return sb.ToString
  End Function

End Class
