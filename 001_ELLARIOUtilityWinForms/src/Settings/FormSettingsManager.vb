' Persists each form's size and location in a per-user config file and restores them. Both public
' methods open the file through GetConfiguration, which creates it with a version entry on first
' use. They then reach the form's element through GetNamedElement, which adds the section and the
' element if either is absent. Elements are looked up by the form's Name, so forms with the same
' Name share one record. Saving writes the whole configuration back, while applying only reads it,
' so anything it adds is not saved.
Imports System.Configuration
Imports System.IO
Imports System.Windows.Forms

Namespace Settings
Public Class FormSettingsManager
    Private Const FormSettingsSectionName = "FormSettingsSection"
    Private Const CONFIG_USER = "user.config"

    Private Shared Function GetConfiguration() As Configuration
        Dim fileMap As New ExeConfigurationFileMap
        fileMap.ExeConfigFilename = Path.Combine( _
                Utility.ApplicationUtility.ApplicationInfo.LocalUserAppDataPath, _
                CONFIG_USER)

        Return GetConfiguration(fileMap)
    End Function

    Private Shared Function GetConfiguration(ByVal fileMap As ExeConfigurationFileMap) As Configuration
        Dim config As Configuration

        config = ConfigurationManager.OpenMappedExeConfiguration( _
                fileMap, _
                ConfigurationUserLevel.None)

        ' When the file does not exist yet, saving a version setting creates it, so later opens
        ' find it.
        If Not config.HasFile Then
            config.AppSettings.Settings.Add("version", _
            My.Application.Info.Version.ToString)
            config.Save()
        End If

        Return config
    End Function

    Private Shared Function GetSection(ByRef config As Configuration, _
            ByVal sectionName As String) As Utility.Settings.FormSettingsSection

        Dim settingsSection As Utility.Settings.FormSettingsSection

        settingsSection = TryCast(config.Sections(FormSettingsSectionName), _
                Utility.Settings.FormSettingsSection)

        If settingsSection Is Nothing Then
            settingsSection = New Utility.Settings.FormSettingsSection()
            ' MachineToLocalUser lets the section be defined in a user-level file such as this
            ' one.
            settingsSection.SectionInformation.AllowExeDefinition = _
                    ConfigurationAllowExeDefinition.MachineToLocalUser
            config.Sections.Add(FormSettingsSectionName, settingsSection)
        End If

        Return settingsSection
    End Function

    Private Shared Function GetNamedElement(ByRef config As Configuration, _
            ByVal name As String) As Utility.Settings.FormSettingsElement

        Dim settingsSection As Utility.Settings.FormSettingsSection = _
                GetSection(config, FormSettingsSectionName)

        Dim settings As Utility.Settings.FormSettingsElementCollection = _
                settingsSection.FormSettings

        Dim form As Utility.Settings.FormSettingsElement = settings.Item(name)
        If form Is Nothing Then
            form = New Utility.Settings.FormSettingsElement
            form.Name = name
            settings.Add(form)
        End If

        Return form
    End Function

    Public Shared Sub ApplySettings(ByRef form As Form)

        Dim config As Configuration = GetConfiguration()
        Dim settingsSection As Utility.Settings.FormSettingsSection = _
                GetSection(config, FormSettingsSectionName)
        Dim formElement As Utility.Settings.FormSettingsElement = _
                GetNamedElement(config, form.Name)


        With formElement
            ' Empty values, as on a newly added element, leave the form's current bounds
            ' unchanged.
            If Not .Size.IsEmpty Then
                form.Size = .Size
            End If
            If Not .Location.IsEmpty Then
                form.Location = .Location
            End If
        End With

    End Sub

    Public Shared Sub SaveSettings(ByVal form As Form)

        Dim config As Configuration = GetConfiguration()

        Dim settings As Utility.Settings.FormSettingsSection = GetSection(config, FormSettingsSectionName)
        Dim frm As Utility.Settings.FormSettingsElement = GetNamedElement(config, form.Name)


        With frm
            Select Case form.WindowState
                Case FormWindowState.Normal
                    .Size = form.Size
                    .Location = form.Location
                ' When the form is minimized or maximized, RestoreBounds gives its normal-state
                ' bounds, so a maximized size is never stored as a normal one.
                Case Else
                    .Size = form.RestoreBounds.Size
                    .Location = form.RestoreBounds.Location
            End Select
        End With

        ' ForceSave makes Save write the section even if the configuration system sees it as
        ' unchanged.
        settings.SectionInformation.ForceSave = True
        config.Save()
    End Sub

End Class
End Namespace
