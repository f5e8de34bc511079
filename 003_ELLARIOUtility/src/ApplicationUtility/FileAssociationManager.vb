' Registers, removes and checks per-user Windows file associations under HKCU\Software\Classes,
' where the extension key names a ProgID and the ProgID key holds the open command, default icon
' and type names. SetFileAssociation and DeleteFileAssociation swallow every exception and report
' only a Boolean, and both call ShellNotification.NotifyOfChange in Finally, so it runs even after
' a partial write. A check succeeds only when the extension maps to the ProgID and that ProgID's
' open command contains this executable's path.
Namespace ApplicationUtility

    Public Class FileAssociationManager

        Public Shared Function CheckFileAssociation(ByVal ext As String, ByVal progId As String) As Boolean
            ' OrElse stops at the first view that matches; the HKCU check is still reached when
            ' the ClassesRoot lookup fails, because that method catches and returns False.
            Return CheckFileAssociationClassesRoot(ext, progId) OrElse _
            CheckFileAssociationCurrentUser(ext, progId)
        End Function

        Public Shared Function DeleteFileAssociation(ByVal ext As String, ByVal progID As String) As Boolean
            Dim success As Boolean = False
            Try

                Dim keyStr As String = "Software\Classes\" & ext
                Dim hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(keyStr, True)
                ' A missing extension key is skipped; an existing one has its default value
                ' blanked rather than deleted, so any other values under the extension are kept.
                If Not hkey Is Nothing Then hkey.SetValue("", "", Microsoft.Win32.RegistryValueKind.String)
                If Not hkey Is Nothing Then hkey.Close()
                keyStr = "Software\Classes\" & progID
                ' DeleteSubKeyTree throws when the ProgID key does not exist, so success stays
                ' False in that case even though the extension was already blanked.
                My.Computer.Registry.CurrentUser.DeleteSubKeyTree(keyStr)

                success = True
            Catch ex As Exception
            Finally

                WindowsUtility.ShellNotification.NotifyOfChange()

            End Try

            Return success
        End Function

        Public Shared Function SetFileAssociation(ByVal ext As String, ByVal progID As String, ByVal friendlyName As String, ByVal iconPath As String, ByVal iconIndex As String) As Boolean

            Dim success As Boolean = False

            Try
                Dim keyStr As String = "Software\Classes\" & ext

                Dim hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(keyStr, True)
                ' OpenSubKey returns Nothing for a missing key, so each key is created only when
                ' needed.
                If hkey Is Nothing Then hkey = My.Computer.Registry.CurrentUser.CreateSubKey(keyStr)
                ' The empty name sets the key's default value, which maps the extension to the
                ' ProgID.
                hkey.SetValue("", progID, Microsoft.Win32.RegistryValueKind.String)
                hkey.Close()

                keyStr = "Software\Classes\" & progID

                hkey = My.Computer.Registry.CurrentUser.OpenSubKey(keyStr & "\shell\open\command", True)
                If hkey Is Nothing Then hkey = My.Computer.Registry.CurrentUser.CreateSubKey(keyStr & "\shell\open\command")
                ' Example: an executable at C:\App\app.exe gives "C:\App\app.exe" "%1" with a
                ' trailing space; both parts are quoted so paths with spaces stay whole, and %1
                ' stands for the opened file.
                hkey.SetValue("", """" + ApplicationInfo.ExecutablePath + """ ""%1"" ", Microsoft.Win32.RegistryValueKind.String)
                hkey.Close()

                hkey = My.Computer.Registry.CurrentUser.OpenSubKey(keyStr & "\DefaultIcon", True)
                If hkey Is Nothing Then hkey = My.Computer.Registry.CurrentUser.CreateSubKey(keyStr & "\DefaultIcon")

                'See if there is actually an index, if so quote the path and add it, otherwise leave the path as it is...
                If Not iconIndex = String.Empty Then iconPath = """" + iconPath + """" + "," + iconIndex
                ' Example: icon path C:\App\app.exe with index 0 is stored as "C:\App\app.exe",0,
                ' while an empty index leaves the path unquoted; a Nothing index compares equal to
                ' String.Empty in VB, so it also counts as no index.
                hkey.SetValue("", iconPath)
                hkey.Close()

                ' The ProgID key already exists here because creating shell\open\command above
                ' created its parents, so OpenSubKey does not return Nothing.
                hkey = My.Computer.Registry.CurrentUser.OpenSubKey(keyStr, True)
                hkey.SetValue("FriendlyTypeName", friendlyName)
                hkey.SetValue("PerceivedType", friendlyName)
                hkey.Close()

                success = True
            Catch ex As Exception
            Finally

                WindowsUtility.ShellNotification.NotifyOfChange()

            End Try

            Return success
        End Function

        Private Shared Function CheckFileAssociationClassesRoot(ByVal ext As String, ByVal progID As String) As Boolean

            Try
                Using hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey(ext, False)

                    ' A missing key makes OpenSubKey return Nothing, and a missing default value
                    ' makes GetValue return Nothing; either way the call throws and the Catch
                    ' turns it into False.
                    If Not hkey.GetValue("").ToString = progID Then Return False
                End Using

                Using hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey(progID & "\shell\open\command")

                    ' Uses Contains rather than equality because the stored command also quotes
                    ' the path and adds the %1 argument; the comparison is case-sensitive.
                    If Not hkey.GetValue("").ToString.Contains(ApplicationInfo.ExecutablePath) Then Return False
                End Using
                Return True
            Catch ex As Exception
                ' Return False

            End Try

            Return False
        End Function

        Private Shared Function CheckFileAssociationCurrentUser(ByVal ext As String, ByVal progID As String) As Boolean

            Try
                Using hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Classes\" & ext, False)

                    If Not hkey.GetValue("").ToString = progID Then Return False
                End Using

                Using hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Classes\" & progID & "\shell\open\command")

                    If Not hkey.GetValue("").ToString.Contains(ApplicationInfo.ExecutablePath) Then Return False
                End Using
                Return True
            Catch ex As Exception
                ' Return False

            End Try

            Return False
        End Function

        ''' <summary>
        ''' Applies the same ProgID and open-command checks to HKLM\Software\Classes, the
        ''' machine-wide classes key.
        ''' </summary>
        Private Shared Function CheckFileAssociationLocalMachine(ByVal ext As String, ByVal progID As String) As Boolean
            Try
                Dim hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Classes\" & ext, False)

                If Not hkey.GetValue("").ToString = progID Then Return False

                hkey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Classes\" & progID & "\shell\open\command")

                If Not hkey.GetValue("").ToString.Contains(ApplicationInfo.ExecutablePath) Then Return False
                Return True

            Catch ex As Exception
                ' Return False

            End Try

            Return False
        End Function

    End Class

End Namespace
