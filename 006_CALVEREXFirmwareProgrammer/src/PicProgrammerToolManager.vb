' Keeps one lazily created table of per-tool details for the programmer command-line utilities,
' keyed by tool. It also resolves where each utility file lives. GetUtilityPath builds an ordered
' list of candidate locations from built-in defaults, the user setting for that tool and the
' program's own folder. It returns the first one where the utility file exists, or an empty string
' if none match. Lookups for a tool missing from the table throw, since the dictionary indexer is
' used directly.
Imports System.IO

Public Class PicProgrammerToolInfo
	Public Tool As PicProgrammerTools
	Public UtilityProvider As String
	Public UtilityLinkText As String
	Public UtilityLinkUrl As String
	Public UtilityFileName As String
	Public UtilityFolderName As String
	Public ToolProductLinkText As String
	Public ToolProductLinkUrl As String
	Public UtilityInfoMessage As String

	Public Sub New(tool As PicProgrammerTools)
		Me.Tool = tool
	End Sub
End Class

Public Class PicProgrammerToolManager
	Private Shared _instance As PicProgrammerToolManager
	''' <summary>
	''' The single instance is built on first access; every shared method goes through it to reach
	''' the tool table.
	''' </summary>
	Private Shared ReadOnly Property Instance As PicProgrammerToolManager
		Get
			If _instance Is Nothing Then _instance = New PicProgrammerToolManager()
			Return _instance
		End Get
	End Property
	Private _tools As Dictionary(Of PicProgrammerTools, PicProgrammerToolInfo)
	Private ReadOnly Property Tools As Dictionary(Of PicProgrammerTools, PicProgrammerToolInfo)
		Get
			Return _tools
		End Get
	End Property

	''' <summary>
	''' Fills the table with exactly four tools; each entry's key is taken from its own Tool field,
	''' so adding a second entry for the same tool would throw.
	''' </summary>
	Protected Sub New()
		Me._tools = New Dictionary(Of PicProgrammerTools, PicProgrammerToolInfo)
		Dim info As PicProgrammerToolInfo

		' Add in the information for all of the tools.

		info = New PicProgrammerToolInfo(PicProgrammerTools.Icd3)
		info.UtilityProvider = "MPLAB"
		info.UtilityFileName = "ICD3CMD.exe"
		info.UtilityFolderName = "ICD3"
		info.ToolProductLinkText = "ICD3 Product Page"
		info.ToolProductLinkUrl = "http://www.microchip.com/icd3"
		info.UtilityLinkText = "Download MPLAB 8"
		info.UtilityLinkUrl = "http://www.microchip.com/mplab"
		info.UtilityInfoMessage = "The ICD3CMD utility is a part of the MPLAB 8 IDE."
		_tools.Add(info.Tool, info)

		info = New PicProgrammerToolInfo(PicProgrammerTools.PicKit2)
		info.UtilityProvider = "MPLAB"
		info.UtilityFileName = "PK2CMD.exe"
		info.UtilityFolderName = "PICkit2"
		info.ToolProductLinkText = "PICkit2 Product Page"
		info.ToolProductLinkUrl = "http://www.microchip.com/pickit2"
		info.UtilityLinkText = "Download PK2CMD"
		info.UtilityLinkUrl = "http://www.microchip.com/pickit2"
		info.UtilityInfoMessage = "Look for the download for PK2CMD on the PICkit2 product page."
		_tools.Add(info.Tool, info)

		info = New PicProgrammerToolInfo(PicProgrammerTools.PicKit3)
		info.UtilityProvider = "MPLAB"
		info.UtilityFileName = "PK3CMD.exe"
		info.UtilityFolderName = "PICkit3"
		info.ToolProductLinkText = "PICkit3 Product Page"
		info.ToolProductLinkUrl = "http://www.microchip.com/pickit3"
		info.UtilityLinkText = "Download MPLAB 8"
		info.UtilityLinkUrl = "http://www.microchip.com/mplab"
		info.UtilityInfoMessage = "The PK3CMD utility is a part of the MPLAB 8 IDE."
		_tools.Add(info.Tool, info)

		info = New PicProgrammerToolInfo(PicProgrammerTools.UsbProg)
		info.UtilityProvider = "embedinc"
		info.UtilityFileName = "pic_prog.exe"
		info.UtilityFolderName = "embed"
		info.ToolProductLinkText = "USBProg Product Page"
		info.ToolProductLinkUrl = "http://www.embedinc.com/products/"
		info.UtilityLinkText = "Download PICProg"
		info.UtilityLinkUrl = "http://www.embedinc.com/picprg/sw.htm"
		info.UtilityInfoMessage = "Only works with 32 bit Windows systems."
		_tools.Add(info.Tool, info)

	End Sub

	Public Shared Function GetUtilityPath(tool As PicProgrammerTools) As String
		Dim locations As New List(Of String)

		' Utility name
		Dim utilityFile As String = Instance.Tools(tool).UtilityFileName
		' MPLAB 8 IDE Programmer Utilities folder contains subfolders for each of the different utilities
		Dim utilFolder As String = Instance.Tools(tool).UtilityFolderName

		' Each tool also has its own folder by default, so allow the default path for the utility first
		Dim folder As String = ""
		' Fixes the search order: the tool's built-in install folder first, then the user's saved
		' location, then the executable's folder, then a development folder only in dev mode.
		Select Case tool
			Case PicProgrammerTools.PicKit2
				folder = My.Settings.PICkit2CmdLocation
				' MPLAB 8 default location will figure prominently in the default paths
				locations.Add(PathCombine("C:\Program Files\Microchip\MPLAB IDE\Programmer Utilities\" _
										, utilFolder))
			Case PicProgrammerTools.PicKit3
				folder = My.Settings.PICkit3CmdLocation
				' MPLAB 8 default location will figure prominently in the default paths
				locations.Add(PathCombine("C:\Program Files\Microchip\MPLAB IDE\Programmer Utilities\" _
										, utilFolder))
			Case PicProgrammerTools.Icd3
				folder = My.Settings.ICD3CmdLocation
				' MPLAB 8 default location will figure prominently in the default paths
				locations.Add(PathCombine("C:\Program Files\Microchip\MPLAB IDE\Programmer Utilities\" _
										, utilFolder))
			Case PicProgrammerTools.UsbProg
				folder = My.Settings.UsbProgLocation
				locations.Add("C:\embedinc")
		End Select
		' An empty setting becomes a bare file name after the combine below, which File.Exists
		' resolves against the process's current directory.
		locations.Add(folder)
		' default to the location of this app
		locations.Add(IO.Path.GetDirectoryName(Application.ExecutablePath))
		' Do a bit of backdooring in debug mode
		If Startup.RunningInDevMode _
		Then locations.Add(PathCombine("G:\Programming\Microchip\MPLAB8\MPLAB IDE\Programmer Utilities" _
										, utilFolder))

		Dim fullPath As String
		' Default return value
		Dim utilityPath As String = ""
		' Locate the file among the possible locations
		For Each place As String In locations
			fullPath = place
			' Each candidate may name the utility file itself or a folder. If it isn't an existing
			' file, the utility file name is appended and checked again.
			If Not File.Exists(fullPath) _
			Then fullPath = Path.Combine(fullPath _
										, utilityFile)
			If File.Exists(fullPath) _
			Then
				utilityPath = fullPath
				Exit For
			End If
		Next

		Return utilityPath
	End Function

	''' <summary>
	''' The first part is taken as is and the rest are joined with Path.Combine, e.g. ("C:\Tools\",
	''' "Sub") gives "C:\Tools\Sub". No parts gives an empty string.
	''' </summary>
	Private Shared Function PathCombine(ParamArray pathParts As String()) As String
		Dim folder As String = ""
		For Each part As String In pathParts
			If folder = "" Then
				folder = part
			Else
				folder = Path.Combine(folder, part)
			End If
		Next
		Return folder
	End Function

	''' <summary>
	''' Returns only the file name, with no folder; GetUtilityPath finds where it lives.
	''' </summary>
	Public Shared Function GetFilename(tool As PicProgrammerTools) As String
		Return Instance.Tools(tool).UtilityFileName
	End Function

	Public Shared Sub SetUtilityPath(tool As PicProgrammerTools _
													, setting As String)
		' Covers PicKit2, PicKit3, Icd3 and UsbProg; any other tool changes nothing.
		Select Case tool
			Case PicProgrammerTools.PicKit2
				My.Settings.PICkit2CmdLocation = setting
			Case PicProgrammerTools.PicKit3
				My.Settings.PICkit3CmdLocation = setting
			Case PicProgrammerTools.Icd3
				My.Settings.ICD3CmdLocation = setting
			Case PicProgrammerTools.UsbProg
				My.Settings.UsbProgLocation = setting
		End Select
	End Sub

	Public Shared Function GetInfo(tool As PicProgrammerTools) As PicProgrammerToolInfo
		Return Instance.Tools(tool)
	End Function

End Class
