''' <summary>
''' Sort strings in natural order using IComparer. 
''' This class can be used in a System.Array.Sort method to determine ordering.
''' </summary>
Public Class clsNaturalOrder
    Implements IComparer

    Private Enum ChunkType
        Alphanumeric
        Numeric
    End Enum

    ''' <summary>
    ''' True when ch matches otherCh's kind: both digits, or both non-digits. Here "Alphanumeric"
    ''' means any non-digit.
    ''' </summary>
    Private Function InChunk(ByVal ch As [Char], ByVal otherCh As [Char]) As Boolean
        Dim type As ChunkType = ChunkType.Alphanumeric

        If [Char].IsDigit(otherCh) Then
            type = ChunkType.Numeric
        End If

        If (type = ChunkType.Alphanumeric AndAlso [Char].IsDigit(ch)) OrElse (type = ChunkType.Numeric AndAlso Not [Char].IsDigit(ch)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Case-insensitive via ToUpper. Digit runs compare as integers, other runs with
    ''' String.CompareTo. For example "COM2" sorts before "COM10" because 2 &lt; 10.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim s1 As String = x.ToString().ToUpper()
        Dim s2 As String = y.ToString().ToUpper()

        If s1 = s2 Then
            Return 0
        End If
        ' An empty string sorts before any non-empty one.
        If String.IsNullOrEmpty(s1) Then
            Return -1
        End If
        If String.IsNullOrEmpty(s2) Then
            Return 1
        End If

        Dim x1 As Integer = 0, y1 As Integer = 0

        While x1 < s1.Length AndAlso y1 < s2.Length
            Dim c1 As [Char] = s1(x1), c2 As [Char] = s2(y1)
            Dim sb1 As New System.Text.StringBuilder(), sb2 As New System.Text.StringBuilder()
            ' Collects the longest run of the same kind starting at x1.
            While x1 < s1.Length And (sb1.Length = 0 OrElse InChunk(c1, sb1(0)))
                sb1.Append(c1)
                x1 += 1

                If x1 < s1.Length Then
                    c1 = s1(x1)
                End If
            End While

            While y1 < s2.Length And (sb2.Length = 0 OrElse InChunk(c2, sb2(0)))
                sb2.Append(c2)
                y1 += 1

                If y1 < s2.Length Then
                    c2 = s2(y1)
                End If
            End While

            Dim result As Integer = 0
            ' If both chunks contain numeric characters, sort them numerically
            If [Char].IsDigit(sb1(0)) AndAlso [Char].IsDigit(sb2(0)) Then
                ' Digit runs compare by length without leading zeros, then digit by digit. Runs
                ' that differ only in leading zeros, such as "07" and "7", compare equal here, and
                ' comparison moves to the next chunk.
                Dim d1 As String = sb1.ToString().TrimStart("0"c), d2 As String = sb2.ToString().TrimStart("0"c)
                result = If(d1.Length <> d2.Length, d1.Length.CompareTo(d2.Length), Math.Sign(String.CompareOrdinal(d1, d2)))
            Else
                result = sb1.ToString().CompareTo(sb2.ToString())
            End If

            If result <> 0 Then
                Return result
            End If
        End While

        ' When all compared chunks are equal, the string that ran out first sorts first. For
        ' example "COM" comes before "COM1".
        If x1 >= s1.Length Then
            Return If(y1 >= s2.Length, 0, -1)
        ElseIf y1 >= s2.Length Then
            Return 1
        End If
        Return 0
    End Function

    Public Shared Sub test()
        Dim a As String() = {"COM1", "COM3", "COM2", "COM5", "COM10", "COM6", "COM4"}
        Dim NaturalComparer As New CALVEREX.FirmwareProgrammer.clsNaturalOrder
        Array.Sort(a, NaturalComparer)
    End Sub

    ''' <summary>
    ''' The items come back as their ToString text, not the original objects.
    ''' </summary>
    Public Shared Sub SortComboBox(ByVal cbo As ComboBox)

        'sort them
        Dim alSorted As New ArrayList()
        For Each item As Object In cbo.Items
            alSorted.Add(item.ToString)
        Next

        alSorted.Sort(New CALVEREX.FirmwareProgrammer.clsNaturalOrder)

        'put them back
        cbo.Items.Clear()
        For Each text As String In alSorted
            cbo.Items.Add(text)
        Next

    End Sub

End Class
