Imports System.ComponentModel
Imports System.IO
Imports ELLARIO.Utility.ApplicationUtility
Imports ELLARIO.Utility.DesignPatterns
Imports ELLARIO.Utility.EnumUtility
Imports ELLARIO.Utility.Settings

''' <summary>
''' Tests for the non-UI utilities that write real state: a settings store, folders under local
''' application data and registry keys under the current user. GUID-based values keep anything left
''' from an earlier run from making a check pass.
''' </summary>
Public Class UtilityTests

    <Fact>
    Public Sub ApplicationPaths_AreCompanyProductVersionFoldersThatExist()
        ' The expected path puts the company, product and version as three separate folder levels
        ' under local application data.
        Dim expected = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                                    ApplicationInfo.CompanyName, ApplicationInfo.ProductName, ApplicationInfo.ProductVersion)
        Assert.Equal(expected, ApplicationInfo.LocalUserAppDataPath)
        ' The folder must exist on disk, not only match as a string.
        Assert.True(Directory.Exists(expected))
        ' GetProductPath for the same special folder must also name an existing directory.
        Assert.True(Directory.Exists(ApplicationInfo.GetProductPath(Environment.SpecialFolder.LocalApplicationData)))
    End Sub

    <Fact>
    Public Sub SimpleSettingsProvider_SavesAndReloads()
        ' The GUID in the value means the reloaded Greeting can only match if this run's Save
        ' stored it.
        Dim value = "hello " & Guid.NewGuid().ToString()
        Dim settings As New SimpleTestSettings()
        settings.Greeting = value
        settings.Count = 42
        settings.Save()

        ' Reading through a new instance is what proves the values were stored; reading
        ' settings.Greeting again would only show the value already in memory.
        Dim reloaded As New SimpleTestSettings()
        Assert.Equal(value, reloaded.Greeting)
        ' Count checks that a non-string setting comes back as the same Integer.
        Assert.Equal(42, reloaded.Count)
    End Sub

    <Fact>
    Public Sub ComplexSettingsProvider_SavesAndReloads()
        Dim value = "hello " & Guid.NewGuid().ToString()
        Dim settings As New ComplexTestSettings()
        settings.Greeting = value
        settings.Save()

        Dim reloaded As New ComplexTestSettings()
        Assert.Equal(value, reloaded.Greeting)
    End Sub

    <Fact>
    Public Sub SettingsCloner_RestoresAllButExcludedValues_AndDirtyTrackerSeesChanges()
        Dim settings As New SimpleTestSettings()
        settings.Greeting = "before"
        settings.Count = 1
        Dim tracker As New DirtyTracker(settings)
        Dim raised As Integer = 0
        AddHandler tracker.DirtyChanged, Sub(s, e) raised += 1

        Dim cloner As New SettingsCloner(settings.PropertyValues)
        ' The clone records every property value except Count, so a restore should bring back
        ' Greeting but leave Count alone.
        cloner.MakeClone(New String() {"Count"})
        settings.Greeting = "after"
        settings.Count = 2
        Assert.True(tracker.IsDirty)
        ' Two properties changed, but the test expects DirtyChanged to be raised only once.
        Assert.Equal(1, raised)

        ' After the restore, Greeting is back to "before", while the excluded Count keeps the 2
        ' set after cloning.
        cloner.RestoreClone()
        Assert.Equal("before", settings.Greeting)
        Assert.Equal(2, settings.Count)
    End Sub

    <Fact>
    Public Sub FileAssociation_SetCheckDelete_InTheRegistry()
        ' Six hex characters of a GUID give an extension that no earlier run can have registered,
        ' which the first check asserts.
        Dim ext = ".eut" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim progId = "ELLARIOTest" & ext
        Assert.False(FileAssociationManager.CheckFileAssociation(ext, progId))
        ' The arguments are the extension, ProgId, description, icon path and icon index "0".
        Assert.True(FileAssociationManager.SetFileAssociation(ext, progId, "Test file", "/tmp/test.ico", "0"))
        Assert.True(FileAssociationManager.CheckFileAssociation(ext, progId))
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Classes\" & progId & "\DefaultIcon")
            ' The default value of DefaultIcon must be the quoted icon path, a comma and the
            ' index.
            Assert.Equal("""/tmp/test.ico"",0", key.GetValue(""))
        End Using
        ' Deleting is part of the test: afterwards the association check must be false again.
        Assert.True(FileAssociationManager.DeleteFileAssociation(ext, progId))
        Assert.False(FileAssociationManager.CheckFileAssociation(ext, progId))
    End Sub

    ''' <summary>
    ''' Only Slow has a Description, so Fast tests the fallback to the member name.
    ''' </summary>
    Public Enum Speeds
        <Description("Slow speed")> Slow
        Fast
    End Enum

    <Fact>
    Public Sub EnumDescriptions_ReadAndMapBack()
        Assert.Equal("Slow speed", EnumDescriptionConverter.GetEnumDescription(Speeds.Slow))
        Assert.Equal("Fast", EnumDescriptionConverter.GetEnumDescription(Speeds.Fast))
        Assert.Equal(Speeds.Slow, EnumDescriptionConverter.GetEnumValue(GetType(Speeds), "Slow speed"))
        ' Lookup matches descriptions, so the bare name of a member that has a description yields
        ' Nothing.
        Assert.Null(EnumDescriptionConverter.GetEnumValue(GetType(Speeds), "Slow"))
        Dim dict = EnumLib.GetEnumAsDictionary(GetType(Speeds))
        ' Keys come in declaration order and are the display texts (the description, or else the
        ' name), each mapping back to its enum value.
        Assert.Equal(New String() {"Slow speed", "Fast"}, dict.Keys)
        Assert.Equal(Speeds.Fast, dict("Fast"))
    End Sub

    ''' <summary>
    ''' Records every sender it is notified with, so the test can count the calls each observer
    ''' received.
    ''' </summary>
    Private Class Observer
        Implements IObserver
        Public Senders As New List(Of Object)
        Public Sub Notify(sender As Object) Implements IObserver.Notify
            Senders.Add(sender)
        End Sub
    End Class

    <Fact>
    Public Sub ObserverRegistry_NotifiesRegisteredObserversOnly()
        Dim registry As New ObserverRegistry()
        ' The collection for "UserCancel" is added by hand before observers are registered through
        ' the indexer.
        registry.Add("UserCancel", New ObserverCollection())
        Dim first As New Observer(), second As New Observer()
        registry("UserCancel").Register(first)
        registry("UserCancel").Register(second)
        registry("UserCancel").Unregister(second)

        registry("UserCancel").Notify(Me)

        ' Assert.Single also fails if first was notified twice, so Notify must reach each
        ' registered observer exactly once.
        Assert.Same(Me, Assert.Single(first.Senders))
        Assert.Empty(second.Senders)
    End Sub

End Class
