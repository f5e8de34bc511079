Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Management

Namespace WindowsUtility
Public Enum WindowsVersions
	<Description("Unknown")> Unknown
	<Description("Windows 3.1")> Windows31
	<Description("Windows 95")> Windows95
	<Description("Windows 98")> Windows98
	<Description("Windows 98SE")> Windows98SE
	<Description("Windows Me")> WindowsMe
	<Description("Windows NT 3.51")> WindowsNt351
	<Description("Windows NT 4.0")> WindowsNt40
	<Description("Windows 2000")> Windows2000
	<Description("Windows 2003")> Windows2003
	<Description("Windows XP")> WindowsXp
	<Description("Windows Vista")> WindowsVista
	<Description("Windows 2008")> Windows2008
	<Description("Windows 7")> Windows7
	<Description("Windows 8")> Windows8
End Enum
Public Module WindowsVersion

	Private _fullString As String = ""
	Private _architecture As Integer
	Private _base As WindowsVersions = WindowsVersions.Unknown
	Private _servicePack As String
	Private _initialized As Boolean
	#Region "Properties"

	Public ReadOnly Property FullString() As String
		Get
			GuardInitialized()
			Return _fullString
		End Get
	End Property
	Public ReadOnly Property Architecture() As Integer
		Get
			GuardInitialized()
			Return _architecture
		End Get
	End Property
	Public ReadOnly Property [Base]() As WindowsVersions
		Get
			GuardInitialized()
			Return _base
		End Get
	End Property
	Public ReadOnly Property ServicePack() As String
		Get
			GuardInitialized()
			Return _servicePack
		End Get
	End Property

	#End Region
	''' <summary>
	''' Fills all four cached fields on the first property read; later reads return the cached
	''' values without querying again.
	''' </summary>
	Private Function GuardInitialized() As Boolean
		If _initialized Then
			Return True
		End If
		_base = GetWindowsVersion()
		_fullString = GetWindowsVersionString()
		_architecture = GetOsArchitecture()
		_servicePack = GetWindowsServicePack()

		_initialized = True
		Return True
	End Function

	''' <summary>
	''' Is64Bit and Is32Bit call GetOsArchitecture on each call instead of using the cached
	''' Architecture.
	''' </summary>
	Public Function Is64Bit() As Boolean
		Return GetOsArchitecture() = 64
	End Function

	Public Function Is32Bit() As Boolean
		Return GetOsArchitecture() = 32
	End Function

	Public Function IsApplication32Bit() As Boolean
		Return GetApplicationArchitecture() = 32
	End Function
	Public Function IsApplication64Bit() As Boolean
		Return GetApplicationArchitecture() = 64
	End Function

	''' <summary>
	''' Retrieves the OS architecture of the current Windows host.
	''' </summary>
	''' <returns>
	'''     One of the following architecture:
	'''     <list type="bullet">
	'''         <item>32</item>
	'''         <item>64</item>
	'''     </list>
	''' </returns>
	''' <remarks>Returns 32 on any error.</remarks>
	Public Function GetOsArchitecture() As Integer
		' This reads the machine-level variable, not the process one, so a 32-bit process on a
		' 64-bit OS still sees the OS value.
		Dim arch As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine)

		' Compares the first 3 characters case-insensitively. A missing or empty value gives 32;
		' any other value, such as AMD64, gives 64.
		If String.IsNullOrEmpty(arch) OrElse String.Compare(arch, 0, "x86", 0, 3, True) = 0 Then
			Return 32
		End If

		Return 64
	End Function

    Public Function GetApplicationArchitecture() As Int32
      ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one.
      If (IntPtr.Size = 4) Then
        Return 32
      ElseIf (IntPtr.Size = 8) Then
          Return 64
      Else
          'We Should not get Here!
          Return 0
      End If
    End Function

	#Region "Is..."

	''' <summary>
	''' Check specified range of windows versions
	''' </summary>
	''' <returns><b>True</b> if version is windows xp or later version; otherwise; <b>false</b></returns>
	Public Function IsAtLeastWindowsXP() As Boolean
		Dim os As OperatingSystem = Environment.OSVersion
		Dim version As Version = os.Version

		'immediately return when OS platform isn't windows nt
		If os.Platform <> PlatformID.Win32NT Then
			Return False
		End If

		'immediately return when OS's major version number is less than XP (5.1)
		If version.Major < 5 Then
			Return False
		End If

		'immediately return when OS's major version number is equal to XP (5),
		'but minor version number is less than XP (1).
		If version.Major = 5 AndAlso version.Minor < 1 Then
			' Version 5.0 is Windows 2000, so it counts as older than XP.
			Return False
		End If

		Return True
	End Function

    ''' <summary>
    ''' Check specified range of windows versions
    ''' </summary>
    ''' <returns>
    ''' <B>True</B> if version is windows vista or later version; otherwise;
    ''' <B>false</B>
    ''' </returns>
    Public Function IsAtLeastWindowsVista() As Boolean
		Dim os As OperatingSystem = Environment.OSVersion
		Dim version As Version = os.Version

		'immediately return when OS platform isn't windows nt
		If os.Platform <> PlatformID.Win32NT Then
			Return False
		End If

		'immediately return when OS's major version number is less than Vista (6)
		If version.Major < 6 Then
			Return False
		End If

		Return True
	End Function


	Public Function IsLessThanWindowsXP() As Boolean
		Return Not IsAtLeastWindowsXP()
	End Function

	Public Function IsLessThanWindowsVista() As Boolean
		Return Not IsAtLeastWindowsVista()
	End Function

	#End Region

	Public Function GetWindowsVersion() As WindowsVersions
		' Starts as Unknown, the zero value. Unmatched combinations such as NT major 10 or Win9x
		' minors other than 0, 10 and 90 return Unknown.
		Dim version As WindowsVersions
		Dim os As OperatingSystem = Environment.OSVersion
		Dim v As Version = os.Version

		'get version of windows system
		If os.Platform = PlatformID.Win32S Then
			'Win32S : win 3.1
			version = WindowsVersions.Windows31
		ElseIf os.Platform = PlatformID.Win32Windows Then
			'windows 95/98/ME
			If v.Minor = 0 Then
				version = WindowsVersions.Windows95
			ElseIf v.Minor = 10 Then
				If (v.Build And &HFFFF) = 2222 Then
					version = WindowsVersions.Windows98SE
				Else
					version = WindowsVersions.Windows98
				End If
			ElseIf v.Minor = 90 Then
				version = WindowsVersions.WindowsMe
			End If
		ElseIf os.Platform = PlatformID.Win32NT Then
			Select Case v.Major
				Case 3
					version = WindowsVersions.WindowsNt351
				Case 4
					version = WindowsVersions.WindowsNt40
				Case 5
					If v.Minor = 0 Then
						version = WindowsVersions.Windows2000
					Else
						version = WindowsVersions.WindowsXp
					End If

				Case 6
					If v.Minor = 0 Then
						version = WindowsVersions.WindowsVista
					ElseIf v.Minor = 1 Then
						version = WindowsVersions.Windows7
					Else
						' Any 6.x with minor 2 or above maps to Windows 8.
						version = WindowsVersions.Windows8
					End If
					Exit Select
			End Select
		End If
		Return version
	End Function

	Public Function GetWindowsServicePack() As String

		' Strips the prefix, so "Service Pack 3" becomes "3". It is empty when no service pack is
		' installed.
		Return Environment.OSVersion.ServicePack.Replace("Service Pack ", "")
	End Function

	Public Function GetWindowsVersionString() As String
		Return GetWindowsVersionString_Net()
	End Function

	Private Function GetWindowsVersionString_Wmi() As String
		Dim searcher As New ManagementObjectSearcher("SELECT * FROM  Win32_OperatingSystem")

		Dim ret As String = ""
		Dim wmiArchitecture As Integer = 0
		Dim osArchitecture As Integer = 0
		Dim winVerString = ""
		Dim winVerSp = ""

		wmiArchitecture = 0
		osArchitecture = 0
		' Any WMI failure is swallowed, leaving winVerString empty so the .NET fallback below
		' applies.
		Try
			Dim results As ManagementObjectCollection = searcher.[Get]()
			For Each mo As ManagementObject In results
				Dim caption As Object = mo.GetPropertyValue("Caption")
				If caption IsNot Nothing Then

					'In Windows 8, the caption was "Microsoft Windows 8 Pro ". Use Regex to remove non-alphanumeric characters and then
					winVerString = Regex.Replace(caption.ToString(), "[^A-Za-z0-9 ]", "")
					' Example: a caption of "Microsoft Windows 8 Pro" with a trademark sign
					' becomes "Windows 8 Pro".
					winVerString = winVerString.Replace("Microsoft", "")
					winVerString = winVerString.Trim()

					If (Not String.IsNullOrEmpty(winVerString)) Then
						'The caption did not include the servcie pack, which is
						' 	stored in a Uint16 property "ServicePackMajorVersion"
						Dim servicePackMajorVersion As Object = Nothing
						Try
							servicePackMajorVersion = mo.GetPropertyValue("ServicePackMajorVersion")

							If (servicePackMajorVersion IsNot Nothing) Then
								' A major version of 0 leaves winVerSp empty, so the Environment
								' value is tried next. That value lacks the "Service Pack "
								' prefix.
								If servicePackMajorVersion.ToString() <> "0" Then
									winVerSp = "Service Pack " & servicePackMajorVersion.ToString()
								End If
							End If
						Catch ex As Exception
						End Try

						If winVerSp = "" Then
							winVerSp = WindowsVersion.GetWindowsServicePack()
						End If
					End If

					Dim archValue As Object = Nothing
					Try
						archValue = mo.GetPropertyValue("OSArchitecture")
						If archValue IsNot Nothing Then
							Dim archStr As String = archValue.ToString()
							' Any OSArchitecture text containing "64" maps to 64; all other text
							' maps to 32.
							wmiArchitecture = (If(archStr.Contains("64"), 64, 32))
						End If
					Catch ex As Exception
					End Try
				End If
			Next
		Catch
		End Try

		If winVerString = "" Then
			winVerString = GetWindowsVersionString_Net()
		End If

		If osArchitecture = 0 Then
			osArchitecture = GetOsArchitecture()
		End If

		If winVerString <> "" Then
			ret = winVerString

			' Appends the service pack only when it is non-empty and not "0".
			If winVerSp <> "" AndAlso Not (winVerSp = "0") Then
				ret &= ", " & winVerSp
			End If

			ret &= ", " & osArchitecture.ToString() & "-bit"


		Else
			'we can't determine version name from .NET
			ret = osArchitecture.ToString() + "-bit"
		End If

		Return ret


	End Function

	Private Function GetWindowsVersionString_Net() As String
		Dim newVersion As String

		Dim os As OperatingSystem = Environment.OSVersion
		Dim v As Version = os.Version
		newVersion = ""

		' Example: "Microsoft Windows 7 Professional" with Service Pack 1 on 64-bit gives "Windows
		' 7 Professional, Service Pack 1, 64-bit".
		newVersion = My.Computer.Info.OSFullName.Replace("Microsoft", "").Trim()

		' An empty OS name returns an empty string, without the architecture part.
		If newVersion <> "" Then
			If os.ServicePack <> "" Then
				newVersion = newVersion + ", " + os.ServicePack
			End If
			newVersion = newVersion + ", " + GetOsArchitecture().ToString() + "-bit"
		End If


		Return newVersion


	End Function

End Module
End Namespace
