' Converts between hex text, byte and word arrays, code page 1252 strings and printable ASCII
' previews. Hex parsers strip spaces and read fixed-width digit groups. Formatters emit uppercase
' hex with a space after each item. HexToData, DataToHex and DataToAscii pick the 8-bit or 14-bit
' variant from a BitArchitecture value, so callers can handle firmware data as an Integer array
' whatever the word size. In 14-bit mode each item is a 16-bit word built from two bytes.
Imports System.Text

Namespace Conversions
Module Convert

  ''' <summary>
  ''' Strips spaces, then turns each two-digit hex pair into one byte, so "0A FF" becomes {10, 255}.
  ''' An odd digit count returns Nothing, and a non-hex pair throws FormatException.
  ''' </summary>
  Public Function HexToBytes(ByVal sHex As String) As Byte()
    sHex = sHex.Replace(" ", "")
    If sHex.Length Mod 2 <> 0 Then Return Nothing
    Dim bytes(sHex.Length \ 2 - 1) As Byte
    For i = 0 To sHex.Length - 1 Step 2
      bytes(i \ 2) = System.Convert.ToByte(sHex.Substring(i, 2), 16)
    Next
    Return bytes
  End Function

  ''' <summary>
  ''' Parses the same way as HexToBytes, but each byte lands in an Integer slot, giving values from
  ''' 0 to 255 for the 8-bit data path.
  ''' </summary>
  Public Function HexToInts(ByVal sHex As String) As Integer()
    sHex = sHex.Replace(" ", "")
    If sHex.Length Mod 2 <> 0 Then Return Nothing
    Dim bytes(sHex.Length \ 2 - 1) As Integer
    For i = 0 To sHex.Length - 1 Step 2
      bytes(i \ 2) = System.Convert.ToByte(sHex.Substring(i, 2), 16)
    Next
    Return bytes
  End Function

  ''' <summary>
  ''' Reads four hex digits per word, with the first pair as the low byte, so "3412" yields 0x1234.
  ''' After spaces are removed, the digit count must be a multiple of four, or Nothing is returned.
  ''' </summary>
  Public Function HexToB14(ByVal sHex As String) As Integer()
    Dim DIGITS_PER_ITEM As Integer = 4
    sHex = sHex.Replace(" ", "")

    If sHex.Length Mod DIGITS_PER_ITEM <> 0 Then Return Nothing
    Dim b14s(sHex.Length \ DIGITS_PER_ITEM - 1) As Integer
    For i = 0 To sHex.Length - 1 Step DIGITS_PER_ITEM
      Dim lowByte As Integer = System.Convert.ToByte(sHex.Substring(i, 2), 16)
      Dim highByte As Integer = System.Convert.ToByte(sHex.Substring(i + 2, 2), 16)
      highByte = highByte << 8

      Dim combined As Integer = highByte + lowByte

      b14s(i \ DIGITS_PER_ITEM) = combined
    Next
    Return b14s
  End Function

  ''' <summary>
  ''' Any architecture other than Bits14 falls back to one byte per item.
  ''' </summary>
  Public Function HexToData(ByVal sHex As String, ByVal bitArchitecture As BitArchitecture) As Integer()
    Select Case bitArchitecture
      Case BitArchitecture.Bits8
        Return HexToInts(sHex)
      Case BitArchitecture.Bits14
        Return HexToB14(sHex)
      Case Else
        Return HexToInts(sHex)
    End Select
  End Function

  ''' <summary>
  ''' Private twin of HexToBytes, used by HexToString; it checks the digit count before it removes
  ''' spaces.
  ''' </summary>
  Private Function HexToByte(ByVal msg As String) As Byte()
    If msg.Replace(" ", "").Length Mod 2 <> 0 Then Return Nothing
    msg = msg.Replace(" ", "")
    Dim comBuffer(msg.Length \ 2 - 1) As Byte
    For i = 0 To msg.Length - 1 Step 2
      comBuffer(i \ 2) = System.Convert.ToByte(msg.Substring(i, 2), 16)
    Next
    Return comBuffer
  End Function

  ''' <summary>
  ''' Each byte becomes two uppercase digits plus a space, so {10, 255} gives "0A FF " with a
  ''' trailing space. The builder is sized for three characters per byte.
  ''' </summary>
  Public Function ByteToHex(ByVal bytes() As Byte) As String
    Dim result As New StringBuilder(bytes.Length * 3)
    For Each b As Byte In bytes
      result.Append(System.Convert.ToString(b, 16).PadLeft(2, "0"c).PadRight(3, " "c))
    Next
    Return result.ToString.ToUpper
  End Function

  Public Function B8ToHex(ByVal bytes() As Integer) As String
    Dim result As New StringBuilder(bytes.Length * 3)
    For Each bt As Integer In bytes
      ' CByte throws OverflowException for any value outside 0 to 255, so only byte-range data can
      ' be formatted here.
      Dim b As Byte = CByte(bt)
      result.Append(System.Convert.ToString(b, 16).PadLeft(2, "0"c).PadRight(3, " "c))
    Next
    Return result.ToString.ToUpper
  End Function

  Public Function B14ToHex(ByVal bytes() As Integer) As String
    Const CHARS_PER_ITEM As Integer = 6 ' "XX XX" <- ends in a char in a 14 bit architecture.
    ' "XX " followed by "XX".
    Dim result As New StringBuilder(bytes.Length * CHARS_PER_ITEM)
    For Each bt As Integer In bytes
      ' The high byte is written first, and PadRight(2) adds nothing to a two-digit string, so
      ' 0x1234 comes out as "1234 ".
      Dim hiByte As Integer = (bt >> 8) And &HFF
      result.Append(System.Convert.ToString(hiByte, 16).PadLeft(2, "0"c).PadRight(2, " "c))
      Dim lowByte As Integer = bt And &HFF
      result.Append(System.Convert.ToString(lowByte, 16).PadLeft(2, "0"c).PadRight(3, " "c))
    Next
    Return result.ToString.ToUpper
  End Function

  ''' <summary>
  ''' Mirrors HexToData: only Bits14 uses the word formatter.
  ''' </summary>
  Public Function DataToHex(ByVal data() As Integer, ByVal bitArchitecture As BitArchitecture) As String
    Select Case bitArchitecture
      Case BitArchitecture.Bits14
        Return B14ToHex(data)
      Case Else
        Return B8ToHex(data)
    End Select
  End Function

  Public Function CharToHex(ByVal chars() As Char) As String
    Return ByteToHex(Encoding.GetEncoding(1252).GetBytes(chars))
  End Function

  ''' <summary>
  ''' Code page 1252 is a single-byte encoding, so each character here becomes exactly one byte and
  ''' each byte one character.
  ''' </summary>
  Public Function StringToBytes(ByVal comString As String) As Byte()
    Return Encoding.GetEncoding(1252).GetBytes(comString)
  End Function

  Public Function BytesToString(ByVal comBytes() As Byte) As String
    Return Encoding.GetEncoding(1252).GetString(comBytes)
  End Function

  Public Function StringToHex(ByVal comString As String) As String
    Dim s1 As String = ByteToHex(StringToBytes(comString))
    ' Drops the trailing space that ByteToHex leaves after the last byte, so "AB" gives "41 42".
    s1 = s1.Substring(0, s1.Length - 1)
    Return s1
  End Function

  Public Function HexToString(ByVal comHex As String) As String
    Return BytesToString(HexToByte(comHex))
  End Function

  Public Function StringToAscii(ByVal s As String) As String
    ' Encoding.ASCII turns any non-ASCII character into '?'. That character is printable, so it
    ' appears as '?' rather than '.'.
    Return BytesToAscii(Encoding.ASCII.GetBytes(s))
  End Function

  Public Function BytesToAscii(ByVal bytes() As Byte) As String
    Dim sb As New StringBuilder
    For i = 0 To bytes.Length - 1
      ' Only codes 32 (space) to 126 (~) are printed; control bytes and high bytes show as '.'.
      If (bytes(i) >= Asc(" "c)) And (bytes(i) <= Asc("~"c)) Then
        sb.Append(Chr(bytes(i)))
      Else
        sb.Append("."c)
      End If
    Next
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Converts an integer array of byte values to a printable ASCII string
  ''' </summary>
  ''' <param name="bytes">Array to convert</param>
  Public Function B8ToAscii(ByVal bytes() As Integer) As String
    Dim sb As New StringBuilder
    For i = 0 To bytes.Length - 1
      sb.Append(GetAscii(bytes(i)))
    Next
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Emits the low byte before the high byte for each word, so 0x4142 gives "BA". The high byte is
  ''' not masked, so a value above 0xFFFF makes it exceed 126, and it shows as '.'.
  ''' </summary>
  Public Function B16ToAscii(ByVal bytes() As Integer) As String
    Dim sb As New StringBuilder
    For i = 0 To bytes.Length - 1
      Dim lowByte As Integer = bytes(i) And &HFF
      sb.Append(GetAscii(lowByte))
      Dim hiByte As Integer = (bytes(i) >> 8)
      sb.Append(GetAscii(hiByte))
    Next
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Lets callers keep either half of each word; with both flags False the result is empty.
  ''' </summary>
  Public Function B16ToAscii(ByVal bytes() As Integer, ByVal includeUpper As Boolean, ByVal includeLower As Boolean) As String
    Dim sb As New StringBuilder
    For i = 0 To bytes.Length - 1
      If includeLower Then
        Dim lowByte As Integer = bytes(i) And &HFF
        sb.Append(GetAscii(lowByte))
      End If
      If includeUpper Then
        Dim hiByte As Integer = (bytes(i) >> 8)
        sb.Append(GetAscii(hiByte))
      End If
    Next
    Return sb.ToString
  End Function

  Private Function GetAscii(ByVal b As Integer) As Char
    If (b >= Asc(" "c)) And (b <= Asc("~"c)) Then
      Return Chr(b)
    Else
      Return "."c
    End If
  End Function

  ''' <summary>
  ''' In 14-bit mode only the low byte of each word is shown, one character per word.
  ''' </summary>
  Public Function DataToAscii(ByVal bytes() As Integer, ByVal bitArchitecture As BitArchitecture) As String
    Select Case bitArchitecture
      Case BitArchitecture.Bits14
        Return B16ToAscii(bytes, False, True)
      Case Else
        Return B8ToAscii(bytes)
    End Select
  End Function

End Module
End Namespace
