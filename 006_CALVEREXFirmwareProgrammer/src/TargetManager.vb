' Lets the user load Intel hex files and reports the results on a DisplayBox. OpenFiles takes the
' paths in order, calls OpenFile to check each one and ask the user how to handle problems, then
' calls LoadFile to parse the file through a ChipLoader and show its build details. FilePath ends
' up holding the last path passed to LoadFile.
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

Public Class TargetManager

#Region " Protected Friend Fields "

    Private appName As String = "Firmware Programmer"
    Protected Friend FilePath As String

    Private _box As DisplayBox

    '' Bootloader:
    Private _bootloaderTarget As ITarget
    Private _bootloaderFile As clsIntelHexFile

    '' Main Programmer:
    Private _target As ITarget
    Private _hexfile As clsIntelHexFile
    Private _numDataBytes As Integer
    Private _numBytesReceived As Integer

    Private _module As TargetModule

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A missing box is replaced with a new DisplayBox, so _box is never Nothing.
    ''' </summary>
    Protected Friend Sub New(ByVal box As CALVEREX.FirmwareProgrammer.DisplayBox)
        If box Is Nothing Then box = New DisplayBox
        _box = box
    End Sub

#End Region

#Region " Protected Friend Methods "

    Protected Friend Sub OpenFiles(ByVal filePaths As String())
        Dim result As DialogResult = DialogResult.Retry
        If filePaths Is Nothing Then
            Exit Sub
        End If

        For Each currentPath As String In filePaths
            result = DialogResult.Retry
            'True only if retrying
            While result = DialogResult.Retry
                result = OpenFile(currentPath)

                If result = DialogResult.Abort Then
                    Exit Sub
                    'Load the file if DialogResult was OK or Ignore
                ElseIf result = DialogResult.OK Or result = DialogResult.Ignore Then
                    Logging.Log.Debug("Loading file '" + currentPath + "'")
                    LoadFile(currentPath)
                    ' FilePath is set even when LoadFile reports failure.
                    FilePath = currentPath
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Returns OK for an existing file at or below the size limit. A missing file returns the
    ''' user's Retry or Cancel choice. A file over Formatting.FileSize.MB returns the user's Abort,
    ''' Retry or Ignore choice, and Ignore lets loading go ahead.
    ''' </summary>
    Protected Friend Function OpenFile(ByVal sFile As String) As DialogResult

        Dim fileLength As Long
        Dim sMsg As String = ""
        Dim dr As DialogResult = DialogResult.OK

        If Not IO.File.Exists(sFile) Then
            sMsg = "File not found " & ControlChars.CrLf + sFile
            dr = MessageBox.Show(sMsg, appName, _
                MessageBoxButtons.RetryCancel, MessageBoxIcon.Information)
            Return dr
        End If

        Dim fi As New IO.FileInfo(sFile)
        fileLength = fi.Length

        If fileLength > Formatting.FileSize.MB Then
            sMsg = "This file is most likely too large to be an Intel hex file suitable for programming." & ControlChars.CrLf _
                & ControlChars.CrLf
            dr = MessageBox.Show(sMsg, appName, _
                MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Information)
            If dr <> DialogResult.Ignore Then Return dr
        End If

        Return dr
    End Function

    Protected Friend Function LoadFile(ByVal filePath As String) As Boolean
        Dim result As Boolean = False
        Dim successMsg As String = ""

        Using loader As New ChipLoader(_box)
            Try
                loader.Load(filePath)

                Dim chip As ChipMemory = loader.Chip

                ' With no RichTextBox, one summary line is written, and fields the chip did not
                ' detect show placeholders; for example "Unknown firmware: v.?.?? (??/??/??),
                ' CRC:" followed by the checksum for a CRC16 target.
                If _box.RichTextBox Is Nothing Then
                    Dim simpleCheck As String = "CHK"
                    If loader.Target.CheckType = CheckTypes.CRC16 Then simpleCheck = "CRC"

                    Dim buildDescription As String = "Unknown firmware"
                    Dim buildVersion As String = "?.??"
                    Dim buildDate As String = "??/??/??"

                    If Not chip.BuildDescription = chip.NotDetected Then buildDescription = chip.BuildDescription
                    If Not chip.BuildVersion = chip.NotDetected Then buildVersion = chip.BuildVersion
                    If Not chip.BuildDate = chip.NotDetected Then buildDate = chip.BuildDate

                    _box.DisplayLine("{0}: v.{1} ({2}), {3}:{4}", _
                        buildDescription, buildVersion, buildDate, simpleCheck, loader.GetFirmwareChecksum(loader.Target, chip))
                Else
                    ' A box with a RichTextBox gets the loader's own detailed display.
                    loader.DisplayInfo()
                End If
                ' True only when loading and displaying both finished without an exception.
                result = True
            Catch ex As IO.IOException
                _box.DisplayLineIfNeeded()
                _box.DisplayLine(MessageTypes.Error, "The file could not be loaded: " & ex.Message)
                Logging.Log.ErrorException("The file could not be loaded.", ex)
            Catch ex As Exception
                _box.DisplayLineIfNeeded()
                _box.DisplayLine(MessageTypes.Error, "The file could not be loaded.")
                Logging.Log.ErrorException("The file could not be loaded.", ex)
            End Try
        End Using
        Return result
    End Function

#End Region

End Class
