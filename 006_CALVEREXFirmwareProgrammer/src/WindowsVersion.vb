Imports System.Environment

''' <summary>
''' Turns the running platform's Environment.OSVersion into a Versions value, and from that into
''' display text. Nothing is cached, so each call reads the version again.
''' </summary>
Friend Class WindowsVersion
    ''' <summary>
    ''' UNKNOWN is first, so its value is 0 and an unset Versions also reads as UNKNOWN.
    ''' </summary>
    Public Enum Versions
        UNKNOWN
        WIN31
        WIN95
        WIN98
        WIN98SE
        WINME
        WINNT351
        WINNT4
        WIN2000
        WINXP
        WIN2003
        WINVISTA
        WIN2008
        WIN7
    End Enum

    ''' <summary>
    ''' Calls GetVersion and then maps its result to a fixed display name. For example, NT 6.0 gives
    ''' WINVISTA, which gives "Windows Vista".
    ''' </summary>
    Public Shared Function GetAsString() As String

        Dim vers As Versions = GetVersion()

        ' Values with no case below, such as WIN31, return this empty string.
        GetAsString = ""

        Select Case vers
            Case Versions.UNKNOWN
                GetAsString = "Unknown"
            Case Versions.WIN95
                GetAsString = "Windows 95"
            Case Versions.WIN98SE
                GetAsString = "Windows 98 Second Edition"
            Case Versions.WIN98
                GetAsString = "Windows 98"
            Case Versions.WINME
                GetAsString = "Windows Me"
            Case Versions.WINNT351
                GetAsString = "Windows NT 3.51"
            Case Versions.WINNT4
                GetAsString = "Windows NT 4.0"
            Case Versions.WIN2000
                GetAsString = "Windows 2000"
            Case Versions.WINXP
                GetAsString = "Windows XP"
            Case Versions.WIN2003
                GetAsString = "Windows 2003"
            Case Versions.WINVISTA
                GetAsString = "Windows Vista"
            Case Versions.WIN2008
                GetAsString = "Windows 2008"
            Case Versions.WIN7
                GetAsString = "Windows 7"
        End Select
    End Function

    Public Shared Function GetVersion() As Versions
        ' OSVersion comes from System.Environment, which is imported at the top of the file.
        Dim osInfo As OperatingSystem = OSVersion

        ' Any platform or version number not matched below leaves the result as UNKNOWN.
        GetVersion = Versions.UNKNOWN
        With osInfo
            Select Case .Platform
                ' Win32S maps to WIN31. GetAsString has no case for WIN31, so that platform shows
                ' as an empty string.
                Case PlatformID.Win32S
                    GetVersion = Versions.WIN31
                Case PlatformID.Win32Windows
                    ' The 9x family is told apart by minor version only: 0, 10 and 90.
                    Select Case .Version.Minor
                        Case 0
                            GetVersion = Versions.WIN95
                        Case 10
                            ' The mask keeps only the low 16 bits of the build number, so any
                            ' higher bits are ignored. For example, a build of &H040A08AE has a
                            ' low word of &H08AE, which is 2222, so it gives WIN98SE. Any other
                            ' low word under minor 10 gives WIN98.
                            If (.Version.Build And &HFFFF) = 2222 Then
                                GetVersion = Versions.WIN98SE
                            Else
                                GetVersion = Versions.WIN98
                            End If
                        Case 90
                            GetVersion = Versions.WINME
                    End Select
                Case PlatformID.Win32NT
                    ' Major versions above 6 are not matched and stay UNKNOWN.
                    Select Case .Version.Major
                        ' Every NT 3.x minor version is reported as NT 3.51.
                        Case 3
                            GetVersion = Versions.WINNT351
                        Case 4
                            GetVersion = Versions.WINNT4
                        Case 5
                            ' Only minors 0, 1 and 2 are matched under major 5. Version 5.3, for
                            ' example, falls through and stays UNKNOWN.
                            Select Case .Version.Minor
                                Case 0
                                    GetVersion = Versions.WIN2000
                                Case 1
                                    GetVersion = Versions.WINXP
                                Case 2
                                    GetVersion = Versions.WIN2003
                            End Select
                        Case 6
                            ' The choice rests on the minor number alone; workstation and server
                            ' editions are not told apart. So 6.1 always yields WIN2008 and 6.2
                            ' always yields WIN7, while 6.3 and higher minors stay UNKNOWN.
                            Select Case .Version.Minor
                                Case 0
                                    GetVersion = Versions.WINVISTA
                                Case 1
                                    GetVersion = Versions.WIN2008
                                Case 2
                                    GetVersion = Versions.WIN7
                            End Select
                    End Select
            End Select
        End With

    End Function

End Class
