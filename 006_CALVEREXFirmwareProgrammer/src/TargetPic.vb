' Describes a 14-bit PIC target: its memory layout, the single-character serial commands with
' their reply patterns, the table of one-character replies to hex records, and a checksum built
' from memory contents. Lazy getters build the header, the bank array, the record-type list and
' the response table on first read, then cache them in fields so later reads return the same
' objects. GetChecksumTotal reads through Me.Banks, so the first checksum can trigger the bank
' build and erase. Programming can also go through an external command-line utility:
' ExternalUtilityPath or GuessDefaultUtilityPath finds it, GetExternalProgramCommands queues the
' call, and the two Print methods report the result.
Imports System.IO
Imports CALVEREX.CompanyInfo
Imports ELLARIO.Utility
Imports ELLARIO.Utility.Namespaces
Imports ELLARIO.Utility.WindowsUtility
Imports ELLARIO.Utility.WindowsUtility.PathUtility
Imports EasyErrorDisplayLibrary
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports CALVEREX.FirmwareProgrammer.Logging
Imports CALVEREX.FirmwareProgrammer.Extensions.Collection.Extensions
Imports NLog.Targets

Public Class TargetPic
    Inherits TargetBase
    Private _header As HeaderDefinition
    Private _bitArchitecture As BitArchitecture = BitArchitecture.Bits14
    ''' <summary>
    ''' &amp;H3FFF has all 14 bits set. BlankLocationValue returns this field, and the Banks getter
    ''' puts the same value on the bank it builds.
    ''' </summary>
    Private _blankLocationValue As Integer = &H3FFF

    ''' <summary>
    ''' Both the Banks getter and setter set this flag. Once it is True, the getter returns the
    ''' stored array instead of building and erasing a new one.
    ''' </summary>
    Private _banksInitialized As Boolean
    Const NUM_BANKS As Integer = 1
    Const _identifier As String = "PIC"
    Private _supportedHexRecordTypes As List(Of String)
    Private _hexrecordResponses As HexRecordStatusCollection

    ' Use external program for writing file to chip
    Private _utilityPath As String
    ''' <summary>
    ''' GuessDefaultUtilityPath tries this path first, then looks for its file name alone beside the
    ''' running executable.
    ''' </summary>
    Public Const DefaultUtilityPath As String = "G:\Programming\Microchip\MPLAB IDE\Programmer Utilities\PICkit3\PK3CMD.exe"

    Public Overrides ReadOnly Property CheckType As CheckTypes
        Get
            Return CheckTypes.Checksum
        End Get
    End Property

    ''' <summary>
    ''' Built once on first read and cached, so every caller gets the same HeaderDefinition instance
    ''' with the 14-bit architecture already set.
    ''' </summary>
    Public Overrides ReadOnly Property Header As HeaderDefinition
        Get
            If _header Is Nothing Then
                _header = New HeaderDefinition(&H00, &H00, &H2FF)
                _header.BitArchitecture = BitArchitecture.Bits14
            End If
            Return _header
        End Get
    End Property

    Public Overrides ReadOnly Property BitArchitecture As BitArchitecture
        Get
            Return BitArchitecture.Bits14
        End Get
    End Property

    Public Overrides ReadOnly Property BlankLocationValue As Integer
        Get
            Return _blankLocationValue
        End Get
    End Property

    Public Overrides ReadOnly Property IsBootloader As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property TargetChip As TargetChips
        Get
            Return TargetChips.PIC
        End Get
    End Property

    ''' <summary>
    ''' Derived from TargetChip, so a subclass that overrides only TargetChip also gets a matching
    ''' name, such as PIC16F716.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return System.Enum.GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    ''' <summary>
    ''' On first read this builds one bank from &amp;H0 to &amp;H3FFF with no extra regions, erases
    ''' it, logs how long that took and stores it in the base class. Subclasses assign through
    ''' MyBase, which runs this class's setter and sets the flag, so this default layout is not
    ''' built over theirs.
    ''' </summary>
    Public Overrides Property Banks As MemoryBank()

        Get
            If _banksInitialized = True Then
                Return MyBase.Banks
            End If

            If MyBase.Banks Is Nothing Then
            End If
            Dim b(NUM_BANKS - 1) As MemoryBank

            Dim permissions As MemoryRegionPermissions
            permissions = permissions Or MemoryRegionPermissions.Readable
            permissions = permissions Or MemoryRegionPermissions.Writable
            permissions = permissions Or MemoryRegionPermissions.Erasable

            b(0) = New MemoryBank(0, &H3FFF, BitArchitecture.Bits14)
            b(0).BlankLocationValue = &H3FFF
            ' Leave as blank location value. Also set to blank location value for program erase
            Dim watch As Stopwatch = New Stopwatch()
            watch.Start()
            b(0).Erase()
            watch.Stop()
            Log.Debug("Erased {0} in {1} msecs.", Me.Identifier, watch.ElapsedMilliseconds)

            MyBase.Banks = b
            _banksInitialized = True
            Return MyBase.Banks
        End Get
        Set(value As MemoryBank())
            ' Marking the banks as initialized here means a later read keeps the supplied array
            ' and does not rebuild the default one.
            MyBase.Banks = value
            _banksInitialized = True
        End Set
    End Property

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return _identifier
        End Get
    End Property

    ''' <summary>
    ''' These are the Intel HEX record types accepted for this target: 00 data, 01 end of file and
    ''' 04 extended linear address.
    ''' </summary>
    Public Overrides ReadOnly Property SupportedHexRecordTypes As List(Of String)
        Get
            If _supportedHexRecordTypes Is Nothing Then
                _supportedHexRecordTypes = New List(Of String)
                Me._supportedHexRecordTypes.Add("00")
                Me._supportedHexRecordTypes.Add("01")
                Me._supportedHexRecordTypes.Add("04")
            End If
            Return _supportedHexRecordTypes
        End Get
    End Property

    ''' <summary>
    ''' Maps each single-character reply the target sends after a hex record to a status and a
    ''' description. The optional fourth argument is extra help text, and the bank replies 0 to 3
    ''' share one template with a {response} placeholder.
    ''' </summary>
    Public Overrides ReadOnly Property HexRecordResponses As HexRecordStatusCollection
        Get
            If _hexrecordResponses Is Nothing Then
                _hexrecordResponses = New HexRecordStatusCollection
                Me._hexrecordResponses.Add("G", HexRecordStatus.Ok, "Record ok")
                Me._hexrecordResponses.Add("E", HexRecordStatus.Ok, "End of file ok", "\nEnd of file.")

                Dim bankTransitionHelpMessage As String = "\nBank {response}: "
                Me._hexrecordResponses.Add("0", HexRecordStatus.Ok, "Select bank 0 ok", bankTransitionHelpMessage)
                Me._hexrecordResponses.Add("1", HexRecordStatus.Ok, "Select bank 1 ok", bankTransitionHelpMessage)
                Me._hexrecordResponses.Add("2", HexRecordStatus.Ok, "Select bank 2 ok", bankTransitionHelpMessage)
                Me._hexrecordResponses.Add("3", HexRecordStatus.Ok, "Select bank 3 ok", bankTransitionHelpMessage)

                ' Only K is classed as Skipped. Every reply from X onward is classed as Error.
                Me._hexrecordResponses.Add("K", HexRecordStatus.Skipped, "Skipped due to address not in writable memory")

                Me._hexrecordResponses.Add("X", HexRecordStatus.Error, "Attempt to access protected address")
                Me._hexrecordResponses.Add("P", HexRecordStatus.Error, "Failure to write to memory")
                Me._hexrecordResponses.Add("V", HexRecordStatus.Error, "Verify error")
                Me._hexrecordResponses.Add("R", HexRecordStatus.Error, "Invalid record type")
                Me._hexrecordResponses.Add("L", HexRecordStatus.Error, "Invalid record length")
                Me._hexrecordResponses.Add("H", HexRecordStatus.Error, "Invalid record format")
                Me._hexrecordResponses.Add("S", HexRecordStatus.Error, "Invalid record checksum")
            End If
            Return _hexrecordResponses
        End Get
    End Property

    ''' <summary>
    ''' Reloads the saved PICkit3CmdLocation setting whenever the field is Nothing or empty, because
    ''' VB compares Nothing as equal to "". Setting the path also writes it into My.Settings.
    ''' </summary>
    Public Property ExternalUtilityPath As String
        Get
            If _utilityPath = "" Then
                _utilityPath = My.Settings.PICkit3CmdLocation
            End If
            Return _utilityPath
        End Get
        Set(value As String)
            _utilityPath = value
            My.Settings.PICkit3CmdLocation = value
        End Set
    End Property

    Public Overrides ReadOnly Property BlankCheckValue As String
        Get
            Return "18CF"
        End Get
    End Property

    ''' <summary>
    ''' Calls ResetChip on the base class before any property of the new instance is read.
    ''' </summary>
    Public Sub New()
        MyBase.ResetChip()
    End Sub

    ''' <summary>
    ''' Sends the character with code 3 and builds both reply patterns around Identifier. A subclass
    ''' with its own identifier, such as PIC16F883, is therefore matched by its own name.
    ''' </summary>
    Public Overrides Function GetConnectCommand() As Command
        Dim v As Command
        v = New Command(Convert.ToChar(3), ".*" & Me.Identifier & ".*\n", "(\s|.)*", "\s*" & Me.Identifier & "." & "*", 5000)
        Return v
    End Function

    ''' <summary>
    ''' Only the range 0 to 0 is special-cased: it sends F and expects a "CRC = " line with four
    ''' characters, each a digit or A to F. Any other range falls back to the base dump command.
    ''' </summary>
    Public Overrides Function GetDumpCommand(start As Integer, [end] As Integer) As Command
        If start = 0 AndAlso [end] = 0 Then
            Return New Command("F", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
        End If

        Return MyBase.GetDumpCommand(start, [end])
    End Function

    ''' <summary>
    ''' Uses the same reply patterns as the 0 to 0 dump but sends C, with 10000 instead of 5000 as
    ''' the last argument.
    ''' </summary>
    Public Overrides Function GetCheckCRCCommand() As Command
        Return New Command("C", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 10000)
    End Function

    ''' <summary>
    ''' The reply pattern accepts any text that contains an S, and S is also set as the success
    ''' pattern.
    ''' </summary>
    Public Overrides Function GetStartCommand() As Command
        Dim v As Command
        v = New Command("S", "(\s|.)*S(\s|.)*", "", 5000)
        v.SuccessPattern = "S"
        Return v
    End Function

    ''' <summary>
    ''' Checks the fixed default path first, then PK3CMD.exe inside the executable's folder, and
    ''' keeps the first one that exists. If neither exists, _utilityPath is returned unchanged,
    ''' which may be an earlier value or empty.
    ''' </summary>
    Public Function GuessDefaultUtilityPath() As String
        Dim utilityName = Path.GetFileName(TargetPic.DefaultUtilityPath)

        Dim possiblePaths As List(Of String) = New List(Of String)
        possiblePaths.Add(TargetPic.DefaultUtilityPath)
        possiblePaths.Add(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), utilityName))

        For Each filePath In possiblePaths
            If File.Exists(filePath) Then
                _utilityPath = filePath
                Exit For
            End If
        Next

        Return _utilityPath
    End Function

    ''' <summary>
    ''' Returns a queue holding one shell command that runs the utility at ExternalUtilityPath. The
    ''' hex file name is wrapped in double quotes so a path with spaces stays one -F argument; the
    ''' device option is fixed in the argument string.
    ''' </summary>
    Public Function GetExternalProgramCommands(hexFile As clsIntelHexFile) As ShellCommandQueue
        Dim result = New ShellCommandQueue
        Dim utilityCommand As ShellCommand
        Dim filename As String = """" & hexFile.FileName & """"
        Dim data As String = """"""
        Dim eof As String = "0"
        Dim verify As String = "0"

        utilityCommand = New ShellCommand(ExternalUtilityPath)
        Dim hexFilePath As String = GetShortPath(hexFile.FileName)
        utilityCommand.Arguments = String.Format("-V5 -P16F716 -F{0} -M -Y", filename)
        utilityCommand.Message = "Running external utility..."
        result.Enqueue(utilityCommand)
        Return result
    End Function

    ''' <summary>
    ''' Tells the user to cycle power and reconnect from the Programming tab, since the target has
    ''' to be connected again after external programming.
    ''' </summary>
    Public Sub PrintExternalCommandSucceededMessage(box As DisplayBox)
        With box
            .DisplayLineIfNeeded()
            .DisplayLine(MessageTypes.Help, "To continue with this target, cycle power on the target board, then select the Programming tab and press the Connect button.")
            .DisplayLine()
        End With
    End Sub

    ''' <summary>
    ''' Lists the checks to make when the external utility fails, shown as bullets between
    ''' StartBulletPoints and EndBulletPoints.
    ''' </summary>
    Public Sub PrintExternalCommandFailedMessage(box As DisplayBox)
        With box
            .DisplayLineIfNeeded()
            .DisplayLine(MessageTypes.Help, "Please check the following")
            .StartBulletPoints()
            .DisplayLine(MessageTypes.Help, "Target board is powered up")
            .DisplayLine(MessageTypes.Help, "SiliconLabs USB Debug Adapter is connected to target board")
            .DisplayLine(MessageTypes.Help, "SiliconLabs USB Debug Adapter is connected to PC")
            .EndBulletPoints()
        End With
    End Sub

    ''' <summary>
    ''' Overwrites the permissions of every region in every bank with readable, writable, erasable
    ''' and checkable, replacing whatever each region had before.
    ''' </summary>
    Sub SetExternalTargetPermissions(banks As MemoryBank())
        Dim region As MemoryRegion
        For Each bank As MemoryBank In banks
            For Each region In bank.Regions
                region.Permissions = MemoryRegionPermissions.Readable Or
                                     MemoryRegionPermissions.Writable Or
                                     MemoryRegionPermissions.Erasable Or
                                     MemoryRegionPermissions.Checkable
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds two values and keeps the low 16 bits. The first is the checksum bank 0 returns for
    ''' &amp;H0, &amp;H0, &amp;H7FF; the second is the word at 8199 (&amp;H2007) masked with
    ''' &amp;H20CF. For example, a bank checksum of &amp;HFF00 and a word of &amp;H3FFF give
    ''' &amp;HFF00 + &amp;H20CF = &amp;H11FCF, returned as &amp;H1FCF.
    ''' </summary>
    Public Overrides Function GetChecksumTotal() As Long
        Dim checksum As Integer
        ' Get checksum from first bank
        checksum = Me.Banks(0).GetChecksum(&H0, &H0, &H7FF)
        ' Get config word in 8199
        Dim v As Integer = Me.Chip.ReadLocation(8199)
        ' Mask out unset bits of config word
        checksum += (v And &H20CF)
        ' Mask final result on two bytes
        checksum = checksum And &HFFFF
        ' The Integer widens to Long on return, and after the mask it always lies in 0 to &HFFFF.
        Return checksum
    End Function

End Class
