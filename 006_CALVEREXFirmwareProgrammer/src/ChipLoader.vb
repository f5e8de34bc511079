' Reads an Intel HEX file into chip memory images and reports what it found in a display box. Load
' makes two passes, each through a helper loader. The first pass reads the file into a fixed-size
' header memory to get the build description and version. Those pick a module, which supplies the
' target and chip memory that the second pass fills. The Display methods then print file, module,
' build, data range and checksum details from the fields Load set. Each instance observes the
' "UserCancel" abort registry, so it must be disposed to unregister.
Imports System.IO
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports CALVEREX.FirmwareProgrammer.Logging
Imports ELLARIO.Utility.DesignPatterns
Imports ELLARIO.Utility.EnumUtility

Public Class ChipLoader
	Implements IObserver, IDisposable

	''' <summary>
	''' Set only by Notify and never cleared, so once a cancel arrives the parse loop stops and
	''' every display method on this instance returns early from then on.
	''' </summary>
	Private _abort As Boolean
	Private _box As DisplayBox
	Public Header As ChipMemory
	Public Target As ITarget
	Public Chip As ChipMemory
	Public [Module] As TargetModule
	Public Hexfile As clsIntelHexFile

	Public IsBootloader As Boolean

	''' <summary>
	''' The disposedValue guard means repeated Dispose calls unregister from the abort registry only
	''' once.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				AbortService.GetRegistry("UserCancel").Unregister(Me)
			End If
		End If
		disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Shared black bold style used for every value printed next to a tab-separated label.
	''' </summary>
	Private Shared MessageTypeBold As New MessageType(Color.Black _
														, FontStyle.Bold)

	''' <summary>
	''' Registering here pairs with the unregister in Dispose; until then the registry keeps a
	''' reference to this instance.
	''' </summary>
	Public Sub New(box As DisplayBox)
		AbortService.GetRegistry("UserCancel").Register(Me)
		Me._box = box
	End Sub

#Region "Displaying / formatting"

	''' <summary>
	''' Loads the file into this instance's fields first, then prints from those fields; the result
	''' of Load is not checked before displaying.
	''' </summary>
	Protected Friend Sub DisplayInfo(hexfile As String)
		Load(hexfile)
		DisplayInfo()
	End Sub

	''' <summary>
	''' Prints from the arguments passed in, except that module info still uses the Header field
	''' filled by Load.
	''' </summary>
	Protected Friend Sub DisplayInfo(hexfile As clsIntelHexFile _
									, chip As ChipMemory _
									, target As ITarget _
									, [module] As TargetModule)

		' hexfile
		DisplayFileInfo(hexfile.FileName)

		' module info
		DisplayModuleInfo(Header, target, [module])

		' chip
		DisplayFirmwareVersionInfo(chip)

		' target and chip
		DisplayFirmwareInfo(target, chip, [module], hexfile)
		DisplayFirmwareChecksum(target, chip, [module], hexfile)

		' Warn if it seems that no build data was detected.
		If (chip.BuildDescription = chip.NotDetected) Then
			_box.Display(MessageTypes.Warning, "No build data was detected. Is this the right file?")
			_box.DisplayLine()
			Log.Warn("No build data was detected in the file.")
		End If
	End Sub

	Protected Friend Sub DisplayInfo()
		' hexfile
		DisplayFileInfo(Hexfile.FileName)

		' module info
		DisplayModuleInfo(Header, Target, [Module])

		' chip
		DisplayFirmwareVersionInfo(Chip)

		' target and chip
		DisplayFirmwareInfo(Target, Chip, [Module], Hexfile)
		DisplayFirmwareChecksum(Target, Chip, [Module], Hexfile)

		' Warn if it seems that no build data was detected.
		If (Chip.BuildDescription = Chip.NotDetected) Then
			_box.Display(MessageTypes.Warning, "No build data was detected. Is this the right file?")
			_box.DisplayLine()
			Log.Warn("No build data was detected in the file.")
		End If
	End Sub

	Protected Friend Sub DisplayFileInfo(filepath As String)
		If _abort Then Exit Sub

		Dim fi As New FileInfo(filepath)

		_box.Display("File:" & vbTab)
		_box.DisplayLine(MessageTypeBold, fi.Name)
		_box.Display("Modified:" & vbTab)
		_box.DisplayLine(MessageTypeBold, File.GetLastWriteTime(filepath).ToString())
	End Sub

	''' <summary>
	''' The bracketed chip name comes from the enum description of target.TargetChip, so target must
	''' be non-null even when no module was found.
	''' </summary>
	Public Sub DisplayModuleInfo(header As ChipMemory _
								, target As ITarget _
								, [module] As TargetModule)
		If _abort Then Exit Sub

		Dim detected As Boolean
		detected = (header.BuildDescription <> header.NotDetected)
		If ([module] IsNot Nothing) Then
			_box.Display("Module: " & vbTab)
			_box.Display(MessageTypeBold, [module].Description)
			_box.Display(" (" & EnumDescriptionConverter.GetEnumDescription(target.TargetChip) & ")")
			_box.DisplayLine()
		Else
			_box.Display("Module: " & vbTab)
			_box.Display(MessageTypes.Warning, "Not detected, using default target")
			_box.Display(" (" & EnumDescriptionConverter.GetEnumDescription(target.TargetChip) & ")")
			_box.DisplayLine()
		End If
	End Sub

	''' <summary>
	''' Returns True if any one of description, version or date differs from NotDetected; each
	''' detected value prints bold, each missing one prints plain.
	''' </summary>
	Public Function DisplayFirmwareVersionInfo(chip As ChipMemory) As Boolean
		If _abort Then Return False

		Dim detected As Boolean = False

		_box.Display("Firmware:" & vbTab)
		If chip.BuildDescription = chip.NotDetected Then
			_box.DisplayLine(chip.BuildDescription)
		Else
			_box.DisplayLine(MessageTypeBold, chip.BuildDescription)
			detected = True
		End If

		_box.Display("Version:" & vbTab)
		If chip.BuildVersion = chip.NotDetected Then
			_box.DisplayLine(chip.BuildVersion)
		Else
			_box.DisplayLine(MessageTypeBold, chip.BuildVersion)
			detected = True
		End If

		_box.Display("Built:" & vbTab)
		If chip.BuildDate = chip.NotDetected Then
			_box.DisplayLine(chip.BuildDate)
		Else
			_box.DisplayLine(MessageTypeBold, chip.BuildDate)
			detected = True
		End If
		Log.Debug($"Detected: {chip.BuildDescription}, Version: {chip.BuildVersion}, Built: {chip.BuildDate}")

		Dim isModuleDetected As Boolean
		isModuleDetected = ([Module] IsNot Nothing)
		' Side effect: if no module was known, one is looked up from this chip's description and
		' version and stored in the Module field.
		If [Module] Is Nothing _
		Then
			[Module] = TargetModuleCollection.GetModule(chip.BuildDescription, chip.BuildVersion)
			isModuleDetected = ([Module] IsNot Nothing)
		End If
		' The missing-description warning takes priority; the unidentified-board warning shows
		' only when some build data was found.
		If Not detected Then
			_box.Display(MessageTypes.Warning, "A description of the firmware was not detected.")
			_box.DisplayLine()
		ElseIf Not isModuleDetected _
		Then
			_box.Display(MessageTypes.Warning, "A target board could not be identified from the description.")
			_box.DisplayLine()
		End If

		Return detected
	End Function

	Public Sub DisplayFirmwareInfo(target As ITarget _
									, chip As ChipMemory _
									, [module] As TargetModule _
									, hexfile As clsIntelHexFile)

		If _abort Then Exit Sub

		If chip Is Nothing Then chip = target.Chip

		_box.Display("Data: " & vbTab)
		' The "#,###" format groups thousands, e.g. 12345 shows as "12,345" in an English culture,
		' but a total of 0 prints as an empty string; the next line repeats the count as four or
		' more hex digits.
		_box.Display(MessageTypeBold, String.Format("{0:#,###}", hexfile.NumDataBytesTotal))
		_box.Display(String.Format(" ({0:X4}) bytes", hexfile.NumDataBytesTotal))
		_box.DisplayLine()
		_box.Display("Range: " & vbTab)
		_box.Display(String.Format("{0:X4}", hexfile.StartAddress))
		_box.Display(" to ")
		_box.Display(String.Format("{0:X4}", hexfile.EndAddress))
		_box.DisplayLine()
	End Sub

	''' <summary>
	''' Besides printing, this stores the computed value into hexfile.Checksum or hexfile.Crc, so
	''' calling it changes the hex file object.
	''' </summary>
	Public Sub DisplayFirmwareChecksum(target As ITarget _
									, chip As ChipMemory _
									, [module] As TargetModule _
									, hexfile As clsIntelHexFile)

		If _abort Then Exit Sub

		If chip Is Nothing Then chip = target.Chip

		Dim detectChecksum As Boolean = False
		Dim detectCrc As Boolean = False
		If target Is Nothing Then
			detectChecksum = True
			detectCrc = True
		Else
			' A target with CheckType Checksum shows only the checksum; any other check type shows
			' only the CRC.
			If target.CheckType = FirmwareProgrammer.CheckTypes.Checksum _
			Then detectChecksum = True _
			Else detectCrc = True
		End If
		Dim checksum As String
		If detectChecksum Then
			' "X4" pads to at least four uppercase hex digits, e.g. 255 becomes "00FF".
			checksum = target.GetChecksumTotal().ToString("X4")
			hexfile.Checksum = checksum
			_box.Display("Chksum: " & vbTab)
			_box.Display(MessageTypeBold, checksum)
		End If

		If detectCrc Then
			Dim crc As String = target.GetCrcTotal().ToString("X4")
			hexfile.Crc = crc
			_box.Display("CRC: " & vbTab)
			_box.Display(MessageTypeBold, crc)
		End If

		_box.Display($" ({target.Chip.GetChecksumRangeString()})")
		_box.DisplayLine()
	End Sub

	Public Function GetFirmwareChecksum(target As ITarget _
									, chip As ChipMemory) As String
		' Returns Nothing rather than a value once a cancel has been received.
		If _abort Then Return Nothing

		If chip Is Nothing Then chip = target.Chip
		If target.CheckType = CheckTypes.Checksum _
		Then Return target.GetChecksumTotal().ToString("X4") _
		Else Return target.GetCrcTotal().ToString("X4")
	End Function

#End Region

	''' <summary>
	''' Returns False if either pass fails or a cancel arrives. On success Header, Module (when
	''' recognised), Target, Chip and IsBootloader are all set from the file.
	''' </summary>
	Public Function Load(filepath As String) As Boolean
		If _box Is Nothing Then _box = New DisplayBox()
		Hexfile = New clsIntelHexFile(filepath)

		' Determine module
		Header = New ChipMemory(0, 767, 255, BitArchitecture.Bits8)
		Header.Header = New HeaderDefinition(0, 0, 767)
		' A separate loader does the parsing and registers for cancel itself; it is disposed on
		' every return path below so it leaves the registry.
		Dim loader As New ChipLoader(_box)
		Dim moduleDetected As Boolean
		' warn is False here, so write failures in the header pass are not collected or reported.
		If loader.LoadFileToChip(Header, Hexfile, False) Is Nothing Then
			loader.Dispose()
			Return False
		End If
		moduleDetected = (Header.BuildDescription <> Header.NotDetected)
		[Module] = TargetModuleCollection.GetModule(Header.BuildDescription _
														, Header.BuildVersion)

		' With a recognised module, the target and chip come from the module and the chip is
		' attached to the target. Otherwise a default target is picked from the header's IsPic
		' flag, and its own chip is used.
		If Not _abort And [Module] IsNot Nothing Then
			IsBootloader = [Module].IsBootloader(Header.BuildDescription)
			Target = [Module].CreateTarget(Header.BuildDescription _
													, Header.BuildVersion)
			Chip = [Module].CreateChipMemory(Header.BuildDescription _
													, Header.BuildVersion)
			Target.Chip = Chip
		Else
			If Header.IsPic _
			Then Target = New TargetPic() _
			Else Target = New TargetDS89C450()
			Chip = Target.Chip
		End If

		' Or evaluates both operands, so the second pass is called whether or not a cancel
		' arrived.
		If loader.LoadFileToChip(Chip, Hexfile, True) Is Nothing Or _abort Then
			loader.Dispose()
			Return False
		End If

		loader.Dispose()
		Return True
	End Function

	''' <summary>
	''' Reuses the Chip and Hexfile fields, so Load or manual assignment must have set them first.
	''' </summary>
	Public Function LoadFileToChip(warn As Boolean) As ChipMemory
		Return LoadFileToChip(Chip, Hexfile, warn)
	End Function

	''' <summary>
	''' Because chip is ByRef, it is set to Nothing on error, which clears the caller's variable as
	''' well as the return value. Parsing stops early on cancel, leaving the chip partly written.
	''' </summary>
	Public Function LoadFileToChip(ByRef chip As ChipMemory _
									, hexfile As clsIntelHexFile _
									, warn As Boolean) As ChipMemory
		' Chip has already been built to the correct specs of the target
		' and the hex file can be read into it.

		Dim isErr As Boolean = False
		Dim lineNum As Integer = 0
		Dim errorString As String = ""
		Dim line As String = ""
		Dim op As New WriteOp

		Try
			Try
				hexfile.Init()
				hexfile.Open()
				Do While hexfile.EOF = False
					lineNum += 1
					If lineNum = 1 Then
						' On the assumption that the first line may be greyed out 
						' (such as on older machines not able to paint the line until later),
						' then delay a little to allow the painting to occur.
						' Setting this to 200 or 300 allows the 
						' first line of the file to be painted before moving forward with parsing.
						Try
							' The first three reads swallow exceptions and only the fourth lets
							' one propagate. So an empty or failing first line costs up to three
							' increasing delays before giving up.
							line = hexfile.ReadLine
						Catch
						End Try
						If line = "" Then
							frmMain.Delay(100)
							Try
								line = hexfile.ReadLine
							Catch
							End Try
						End If
						If line = "" Then
							frmMain.Delay(300)
							Try
								line = hexfile.ReadLine
							Catch
							End Try
						End If

						If line = "" Then
							frmMain.Delay(500)
							line = hexfile.ReadLine
						End If
					Else
						line = hexfile.ReadLine
					End If
					Dim record As HexRecord = hexfile.CurrentLineRecord
					Dim numBytes As Integer = record.NumDataBytes
					Select Case record.Type
						' Only data records (type 00) write to the chip; the other types are left
						' for the hex file object and do nothing here.
						Case "00"
							Dim lineOp As New WriteOp(lineNum, record.Address32, record.Data)
							chip.WriteOp(lineOp)
							' Failures are kept for the report only when warn is set and at least
							' one failure is not a permission error. Writes to non-writeable areas
							' alone are treated as expected.
							If warn _
							And lineOp.Failures > 0 _
							AndAlso lineOp.ErrorCodes(WriteErrorCode.NonWriteablePermission) <> lineOp.Failures Then
								op.Merge(lineOp)
							End If
							' The running total is refreshed after each data record, so a
							' cancelled load still reports the bytes read so far.
							hexfile.NumDataBytesTotal = hexfile.numDataBytesProcessed
						Case "01"
							Dim nada As Integer = 0
						Case "02"
							Dim nada As Integer = 0
						Case "04"
							Dim nada As Integer = 0
						Case Else
							Dim nada As Integer = 0
					End Select

					' Pumping the message loop keeps the window painting and lets a cancel click
					' reach Notify, which the next line checks.
					System.Windows.Forms.Application.DoEvents()

					If _abort Then Exit Do

				Loop
			Catch fx As FormatException
				' Rewrapping lets the outer handler catch it like any other format error, after
				' the inner Finally has closed the file.
				Throw New FormatException(fx.Message, fx)
			Finally
				hexfile.Close()
			End Try

			' An aborted load leaves FileStatus as it was rather than marking it Loaded.
			If Not _abort Then
				hexfile.FileStatus = FileStatus.Loaded
			End If
		Catch ix As InvalidDataException
			Log.ErrorException("Error loading file.", ix)
			isErr = True
			errorString = ix.Message
		Catch iox As IOException
			Log.ErrorException("Error loading file.", iox)
			isErr = True
			errorString = iox.Message
			MessageBox.Show(errorString)
		Catch fx As FormatException
			Log.ErrorException("Error loading file.", fx)
			isErr = True
			errorString = fx.Message
			MessageBox.Show(errorString)
		Catch ex As Exception
			isErr = True
			errorString = ex.Message
			Log.ErrorException("Error loading file.", ex)
		Finally
			If isErr Then
				hexfile.FileStatus = FileStatus.Error
				_box.DisplayLineIfNeeded()
				If errorString <> "" Then
					errorString = String.Format("Line {0}: {1}", lineNum, errorString)
					_box.DisplayLine(MessageTypes.Error, errorString)
				End If
				_box.DisplayLine(MessageTypes.Error, "Error loading file")
				_box.DisplayLine()
				chip = Nothing
			End If
			' The report runs even after an error. Each failure code except permission gets one
			' bullet with its count and description, plus an indented address list, and the
			' heading appears only before the first.
			If warn And Not (op.Failures = op.ErrorCodes(WriteErrorCode.NonWriteablePermission)) Then
				Dim message As String = ""
				For Each code As WriteErrorCode In [Enum].GetValues(GetType(WriteErrorCode))
					If code = WriteErrorCode.NonWriteablePermission Then
						' Permission errors are expected and not reported
					ElseIf op.ErrorCodes(code) > 0 Then
						If message = "" Then
							message = "Some errors occurred while loading the file."
							_box.DisplayLineIfNeededOnIdle()
							_box.DisplayLineOnIdle(MessageTypes.Error, message)
						End If
						_box.DisplayLineIfNeededOnIdle()
						_box.StartBulletPointsOnIdle()
						message = String.Format("{1} errors: {2}" _
												, vbCrLf _
												, op.ErrorCodes(code) _
												, EnumDescriptionConverter.GetEnumDescription(code) _
												, op.GetErrorAddressString(code))
						_box.DisplayLineOnIdle(MessageTypes.Error, message)
						_box.EndBulletPointsOnIdle()
						_box.StartIndentOnIdle()
						message = op.GetErrorAddressString(code)
						_box.DisplayLineOnIdle(MessageTypes.Error, message)
						_box.EndIndentOnIdle()
					End If
				Next
			End If
		End Try

		Return chip
	End Function

#Region "IObserver"

	''' <summary>
	''' Called by the abort registry; this is the only place the abort flag is set.
	''' </summary>
	Public Sub Notify(ByVal subject As Object) Implements IObserver.Notify
		_abort = True
	End Sub

#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls
#End Region
End Class
