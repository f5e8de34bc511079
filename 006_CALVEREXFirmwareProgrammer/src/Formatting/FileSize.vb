Imports CALVEREX.FirmwareProgrammer.Formatting.Numbers

Namespace Formatting
''' <summary>
''' Wraps a byte count and formats it with a binary (1024-based) unit suffix.
''' </summary>
Public Class FileSize
    ' A class to handle bytes and offer some handy functions for working with bytes

    ' Just some constants, -bytes fit nicely in a long (64 bit Int) but I would have to
    ' make life very difficult to get to yottabytes^^

    Public Const B = 1
    Public Const KB = 1024
    Public Const MB = 1048576
    Public Const GB = 1073741824
    ''' <summary>
    ''' From TB up the values exceed Integer. ZB and YB exceed Long as well, so they are Double
    ''' literals and only approximate.
    ''' </summary>
    Public Const TB = 1099511627776
    Public Const PB = 1125899906842624
    Public Const EB = 1152921504606846976
    Public Const ZB = 1180591620717411303424.0 ' This gets close to the sizes where precision problems could show
    Public Const YB = 1208925819614629174706176.0

    ' Note that the length of KB, MB, etc will always be 2, except for B,
    ' which will be 1. Therefore length and pos are predictable if you need a fixed
    ' length version

    Private _separator As String
    Private _bytes As Long

    ' Two separators, one default and one for bytes. Most people won't like just "445B" or
    ' something. I like "445 B". I use a space instead of non-breaking space
    ' here because this seems to behave better on forums, etc

    Public Shared Property DefaultSeparator As String = " "
    Public Shared Property DefaultBytesSeparator As String = " "
    Public Shared Property BytesSeparator As String = " "

    Property Separator As String
        Get
            Return _separator
        End Get
        Set(value As String)
            _separator = value
        End Set
    End Property

    ''' <summary>
    ''' Each instance starts with the shared DefaultSeparator; changing DefaultSeparator later does
    ''' not affect existing instances.
    ''' </summary>
    Public Sub New(ByVal bytes As Long)
        _separator = DefaultSeparator
        _bytes = bytes
    End Sub

    Public Overrides Function ToString() As String
        Return FormatBytes(_bytes, _separator)
    End Function

    ''' <summary>
    ''' format is a numeric format spec such as "0.0". For example, 1572864 bytes in MB gives
    ''' "1.5MB", with no separator before the suffix.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal units As FileSizeUnits) As String
        format = "{0:" + format + "}"
        Return FormatBytes(format, _bytes, units)
    End Function

    ' Static -bytes functions for greater ease of use

    Public Shared Overloads Function FormatBytes(ByVal format As String, ByVal numbytes As Double, ByVal units As FileSizeUnits) As String
        ' Format the function:

        format += GetSuffix(units)

        ' Calculate the -bytes

        Return String.Format(format, (numbytes / Math.Pow(1024, units)))
    End Function

    ''' <summary>
    ''' The numeric value of units is used as the power of 1024 in FormatBytes, so each enum value
    ''' must match the suffix chosen here.
    ''' </summary>
    Private Shared Function GetSuffix(ByVal units As FileSizeUnits) As String
        Select Case units
            Case FileSizeUnits.InBytes
                Return "B"
            Case FileSizeUnits.InKBytes
                Return "KB"
            Case FileSizeUnits.InMBytes
                Return "MB"
            Case FileSizeUnits.InGBytes
                Return "GB"
            Case FileSizeUnits.InTBytes
                Return "TB"
            Case FileSizeUnits.InPBytes
                Return "PB"
            Case FileSizeUnits.InEBytes
                Return "EB"
            Case FileSizeUnits.InZBytes
                Return "ZB"
            Case FileSizeUnits.InYBytes
                Return "YB"
            Case Else
                Throw New ArgumentOutOfRangeException("units")
        End Select
    End Function

    Public Shared Overloads Function FormatBytes(ByVal numBytes As Double) As String
        Return FormatBytes(numBytes, _defaultSeparator)
    End Function

    Public Shared Overloads Function FormatBytes(ByVal numBytes As Double, ByVal separator As String) As String
        ' Zero and negative counts both print as "0 bytes". The byte branches use
        ' DefaultBytesSeparator and ignore the separator argument.
        If numBytes <= 0 Then
            Return "0" + _defaultBytesSeparator + "bytes"
        ElseIf numBytes = 1 Then
            Return "1" + _defaultBytesSeparator + "byte"
        ElseIf numBytes <= 999 Then
            Return Format(numBytes, "0") + _defaultBytesSeparator + "bytes"
        ElseIf numBytes <= 999.0 * KB Then
            Return ThreeNonZeroDigits(numBytes / KB) + separator + "KB"
        ElseIf numBytes <= 999.0 * MB Then
            Return ThreeNonZeroDigits(numBytes / MB) + separator + "MB"
        ElseIf numBytes <= 999.0 * GB Then
            Return ThreeNonZeroDigits(numBytes / GB) + separator + "GB"
        ElseIf numBytes <= 999.0 * TB Then
            Return ThreeNonZeroDigits(numBytes / TB) + separator + "TB"
        ElseIf numBytes <= 999.0 * PB Then
            Return ThreeNonZeroDigits(numBytes / PB) + separator + "PB"
        ElseIf numBytes <= 999.0 * EB Then
            Return ThreeNonZeroDigits(numBytes / EB) + separator + "EB"
        ElseIf numBytes <= 999.0 * ZB Then
            Return ThreeNonZeroDigits(numBytes / ZB) + separator + "ZB"
        Else
            Return ThreeNonZeroDigits(numBytes / YB) + separator + "YB"
        End If
    End Function
End Class
End Namespace
