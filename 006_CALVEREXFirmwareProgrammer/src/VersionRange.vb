''' <summary>
''' Inclusive range of System.Version values, built from two versions or parsed from text such as
''' "1.0-2.0", "1.5" or "2.0+". A trailing plus runs the range to 999.0, and bounds parsed in
''' reverse order are swapped. Contains and the display text read the resulting Start and End.
''' </summary>
Public Class VersionRange
  Implements IRange(Of Version)

  Private Const MAX_VERSION As String = "999.0"
  Private Const MIN_VERSION As String = "0.0"

  Private _start As New Version
  Private _end As New Version(MAX_VERSION)

  Public Shared MinValue As New Version(MIN_VERSION)
  Public Shared MaxValue As New Version(MAX_VERSION)

  ReadOnly Property Start As Version
    Get
      Return _start
    End Get
  End Property

  ReadOnly Property [End] As Version
    Get
      Return _end
    End Get
  End Property

  Public ReadOnly Property RangeString As String
    Get
      Return Start.ToString & "-" & [End].ToString
    End Get
  End Property

  Public Sub New(ByVal value As Version)
    Me.New(value, value)
  End Sub

  Public Sub New(ByVal start As String, ByVal [end] As String)
    Me.New(New Version(start), New Version([end]))
  End Sub

  Public Sub New(ByVal start As Version, ByVal [end] As Version)
    _start = start
    _end = [end]
  End Sub

  Public Sub New(ByVal rangeString As String)
    Parse(rangeString)
  End Sub

  Private Sub Parse(ByVal rangeString As String)
    Dim s As String = rangeString
    Dim e As String = rangeString

    ' Only the first two dash-separated parts are read; without a dash the same text is used for
    ' both ends. Each part needs at least major and minor numbers, or Version throws.
    If rangeString.Contains("-") Then
      Dim parts As String() = rangeString.Split("-"c)
      s = parts(0).ToLower.Trim
      e = parts(1).ToLower.Trim
    End If

    ' A plus suffix on the start, as in "2.0+", sets End to MaxValue, and the end part is then
    ' ignored.
    If s.EndsWith("+") Then
      _start = New Version(s.Replace("+", ""))
      _end = MaxValue
    Else
      _start = New Version(s)
      _end = New Version(e)
    End If

    ' For example, "3.0-1.0" becomes Start 1.0, End 3.0.
    If Start > [End] Then
      Dim temp As Version = Start
      _start = [End]
      _end = temp
    End If
  End Sub

  Public Function Contains(ByVal value As Version) As Boolean _
  Implements IRange(Of Version).Contains
    Return (value >= Start AndAlso value <= [End])
  End Function

  Public Function GetRangeString(ByVal formatString As String) As String _
  Implements IRange(Of Version).GetRangeString
    ' Bounds equal to the shared 0.0 and 999.0 limits are shown as open ends, so a range from 2.0
    ' to 999.0 reads "2.0 and up".
    If (Me.Start = MinValue) AndAlso (Me.End = MaxValue) Then
      ' Entire range
      Return "any"
    ElseIf Me.Start = MinValue Then
      Return "up to " & Me.End.ToString
    ElseIf Me.End = MaxValue Then
      Return Me.Start.ToString & " and up"
    Else
      Return String.Format("{0} - {1}", Me.Start, Me.End)
    End If
  End Function
End Class
