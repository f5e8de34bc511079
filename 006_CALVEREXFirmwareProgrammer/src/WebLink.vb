''' <summary>
''' Opens a web address with the desktop's handler: the Windows shell, or xdg-open elsewhere, since
''' Mono's Process.Start does not hand a web address to a handler.
''' </summary>
Friend Module WebLink

    Friend Sub OpenUrl(ByVal url As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(url)
        Else
            Process.Start("xdg-open", url)
        End If
    End Sub

End Module
