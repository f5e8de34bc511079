' Describes the DS89C450 target for a text-based serial monitor. Each Get...Command method builds
' a Command from the text to send, regular expressions for the reply and a final value of 5000,
' and the Is... methods judge the replies that come back. Checking is CRC16, and a blank part is
' expected to report B001. GetCheckCRCCommand and GetDumpCommand read Banks(0), so the banks held
' by the base class must exist before either is called.
Imports System.Text.RegularExpressions

Public Class TargetDS89C450
    Inherits TargetBase

#Region " Private Constants "

    ''' <summary>
    ''' This text proves a connection in IsConnectSuccessful and is also placed inside the connect
    ''' patterns, where it is read as a regular expression, so any regex characters added here
    ''' change how replies match.
    ''' </summary>
    Private Const _identifier As String = "DS89C450"

#End Region

#Region " Private Properties & Fields "

    Private _checkCRCCommand As Command
    Private _banksInitialized As Boolean

#End Region

    ''' <summary>
    ''' The TargetChip that this Target represents.
    ''' </summary>
    Public Overrides ReadOnly Property TargetChip() As TargetChips
        Get
            Return TargetChips.DS89C450
        End Get
    End Property

    ''' <summary>
    ''' The name of this target.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Takes the enum member's name, so this yields "DS89C450".
            Return [Enum].GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    ''' <summary>
    ''' The memory banks that this Target will read and write.
    ''' </summary>
    Public Overrides Property Banks() As MemoryBank()
        Get
            If Not _banksInitialized Then
                Dim localBanks(0) As MemoryBank
                localBanks(0) = New MemoryBank(&H0, &HFFFF)
                _banksInitialized = True
            End If
            ' Returns whatever bank array the base class holds; the methods below read only its
            ' first entry.
            Return MyBase.Banks
        End Get
        Set(ByVal value As MemoryBank())
            MyBase.Banks = value
        End Set
    End Property

    ''' <summary>
    ''' An ASCII string used to select this Target from a list.
    ''' </summary>
    ''' <remarks>This string can include Regular Expressions.</remarks>
    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return _identifier
        End Get
    End Property

    ''' <summary>
    ''' A string of hex digits, corresponding to the Checksum or CRC location, for a blank processor.
    ''' </summary>
    Public Overrides ReadOnly Property BlankCheckValue() As String
        Get
            ' Compared as plain text against the reply, so it must match the device's four
            ' uppercase hex digits exactly; IsErasedCRC repeats the same literal.
            Return "B001"
        End Get
    End Property

    Public Overrides ReadOnly Property CheckType() As CheckTypes
        Get
            Return CheckTypes.CRC16
        End Get
    End Property

#Region " Construction & Destruction "

    ''' <summary>
    ''' Creates an instance of a TargetDS89C450.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Methods to Return Commands "

    Public Overrides Function GetConnectCommand() As Command
        ' Sends one character built from code 3. The first pattern wants a line containing the
        ' identifier followed by a line starting with '>'; for example "DS89C450 ...", newline, ">
        ' " matches it.
        Dim connectCommand As Command = New Command( _
            Convert.ToChar(3), _
            String.Format(".*{0}.*\n\>.*", Identifier), _
            "(\s|.)*>.*", _
            String.Format("\s*{0}.*", Identifier), _
            5000)

        Return connectCommand
    End Function

    Public Overrides Function GetEraseCommand() As Command
        ' Erase sends "K" and accepts any text that ends on a line with the '>' prompt.
        Return New Command("K", "(\s|.)*>.*", "", 5000)
    End Function

    Public Overrides Function GetCheckCRCCommand() As Command
        ' X4 pads each address to at least four hex digits; for a bank from &H0 to &HFFFF this
        ' gives "C 0000 FFFF".
        Dim command As String = String.Format("C {0:X4} {1:X4}", Banks(0).StartAddress, Banks(0).EndAddress)
        ' The command is kept in _checkCRCCommand as well as returned. Both patterns want "CRC = "
        ' plus four characters, and the second limits those characters to digits and uppercase A
        ' to F.
        _checkCRCCommand = New Command(command, "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)

        Return _checkCRCCommand
    End Function

    Public Overrides Function GetProgramCommand() As Command
        Return New Command("L", "(\s|.)*L(\s|.)*", "", 5000)
    End Function

    Public Overrides Function GetVerifyCommand() As Command
        Return New Command("V", "(\s|.)*V(\s|.)*", "", 5000)
    End Function

    Public Overrides Function GetDumpCommand(ByVal start As Integer, ByVal [end] As Integer) As Command
        ' Only the pair 0 and 0 selects the whole of bank 0, so a dump of just address 0 cannot be
        ' requested; And evaluates both comparisons.
        If start = 0 And [end] = 0 Then
            start = Banks(0).StartAddress
            [end] = Banks(0).EndAddress
        End If

        ' X0 writes the shortest hex form with no padding; start &H100 and end &H1FF give "D 100
        ' 1FF".
        Dim command As String = String.Format("D {0:X0} {1:X0}", start, [end])
        Return New Command(command, "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
    End Function

#End Region

#Region " Response Evaluation "

    Public Overrides Function IsConnectSuccessful(ByVal response As String) As Boolean
        If response Is Nothing Then Return False

        ' Identifier is used as a regex that may match anywhere, so any reply containing
        ' "DS89C450" counts as connected.
        If Regex.IsMatch(response, Identifier) Then Return True

        Return False
    End Function

    Public Overrides Function IsErasedCRC(ByVal response As String) As Boolean
        ' An empty checksum is passed because IsCRCMatch looks only at the CRC text.
        Return IsCRCMatch(response, "B001", "")
    End Function

    Public Overrides Function IsCheckCRCSuccessful(ByVal response As String) As Boolean
        If response Is Nothing Then Return False

        ' Any reply containing "CRC" passes, even if no digits follow it.
        Return response.Contains("CRC")
    End Function

    Public Overrides Function IsCRCMatch(ByVal response As String, ByVal expectedCRC As String, ByVal expectedChksum As String) As Boolean
        If expectedCRC Is Nothing Then Return False

        ' Expected "B001" needs the exact substring "CRC = B001". The test is case-sensitive, so
        ' "b001" fails, and expectedChksum is not used.
        Return response.Contains("CRC = " + expectedCRC)
    End Function

#End Region

End Class
