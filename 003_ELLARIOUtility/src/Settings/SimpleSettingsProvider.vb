#Region "Imports"

Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Threading

Imports ELLARIO.Utility.ApplicationUtility

#End Region

Namespace Settings
''' <summary>
''' Keeps user-scoped settings in the appSettings section of user.config under
''' ApplicationInfo.LocalUserAppDataPath, with a 1 MiB cap on the in-memory copy. Other settings are
''' read only from the application's own appSettings.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class SimpleSettingsProvider
  Inherits System.Configuration.SettingsProvider
  Implements System.Configuration.IApplicationSettingsProvider

#Region "Fields"

  'This is the name given to the settings provider
  Private Const PROVIDER_NAME As String = "UserAppSettingsProvider"

  Private Const CONFIG_EXTENSION As String = ".config"

  'Defines the name of the application settings configuration file
  Private Const CONFIG_USER As String = "user.config"

  'Error strings
  Private Const ERR_SCOPE_INVALID As String = "The setting: {0}, has an invalid " & _
    "scope."

  'Stipulates the max data size allowed per user configuration file
  Private Const SIZE_LIMIT As Integer = &H100000

  'String variable to hold the name of the applicationName defined in the config file
  Private _providerAppName As String = Reflection.Assembly.GetExecutingAssembly().GetName().Name

  'Create a variable for the entire local configuration section 
  'This will contain all user settings within the NameValueCollection 
  Private _userAppSettings As SyncNameValueCollection

  'Holds the name of the encryption provider
  Private _protectionProviderName As String = String.Empty

  'Object used for locking
  Private _lockTarget As New Object

  'String that holds the path to the user config from the previous version of the application (if any).
  Private _previousVersionPath As String = String.Empty

#End Region

#Region "Inner Classes"

  'Custom thread safe collection class
  <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
  Private Class SyncNameValueCollection
    Inherits NameValueCollection

    'Collection to hold the values
    Private _wrappedCollection As NameValueCollection

    'The object used for locking the collection 
    Private _root As Object

    'Tracks the current collection size
    Private _currentDataSize As Integer

    ''' <summary>
    ''' Every member locks on the wrapped collection's SyncRoot, so code locking that SyncRoot
    ''' directly shares the same lock.
    ''' </summary>
    Public Sub New(ByVal collectionToWrap As NameValueCollection)
      _wrappedCollection = collectionToWrap
      _root = DirectCast(collectionToWrap, ICollection).SyncRoot
    End Sub

#Region "Properties"

    'Properties
    Public Overrides ReadOnly Property AllKeys() As String()
      Get
        SyncLock _root
          Return _wrappedCollection.AllKeys
        End SyncLock
      End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
      Get
        SyncLock _root
          Return _wrappedCollection.Count
        End SyncLock
      End Get
    End Property

    Public Overloads Default ReadOnly Property Item(ByVal index As Integer) As Object
      Get
        SyncLock _root
          Return _wrappedCollection(index)
        End SyncLock
      End Get
    End Property

    Public Overloads Default Property Item(ByVal name As String) As Object
      Get
        SyncLock _root
          Return _wrappedCollection(name)
        End SyncLock
      End Get

      Set(ByVal value As Object)

        ' Both are checked before taking the lock, and the value is stored through ToString.
        If name Is Nothing OrElse value Is Nothing Then
          Throw New ArgumentNullException
        End If

        SyncLock _root
          ResolveAddOrReplace(name, value.ToString)
        End SyncLock

      End Set
    End Property

    Public Overrides ReadOnly Property Keys() As NameObjectCollectionBase.KeysCollection
      Get
        SyncLock _root
          Return _wrappedCollection.Keys
        End SyncLock
      End Get
    End Property

#End Region

#Region "Methods"

#Region "Private Methods"

    ''' <summary>
    ''' Callers must hold _root; this method does not lock. Sizes count two bytes per character, and
    ''' SIZE_LIMIT is &amp;H100000 = 1,048,576 bytes. Example: new name "Theme" with value "Dark"
    ''' costs 5*2 + 4*2 = 18 bytes. When the total is already at the limit, or the pair would pass
    ''' it, False is returned and the pair is dropped without an error. The total only grows when
    ''' True is returned.
    ''' </summary>
    Private Function AllowAdd(ByVal name As String, ByVal value As String) As Boolean

      Dim bAllowAdd As Boolean = False
      Dim sizeOfNewData As Integer = 0

      'Check to see if acceptable bounds are available
      If _currentDataSize < SIZE_LIMIT Then
        'Check to see if the value already exists
        If _wrappedCollection.Get(name) Is Nothing Then
          ' A name not yet present is charged its own length. A second Add to an existing name
          ' appends another value under it, so the name is not charged again.
          sizeOfNewData = name.Length * 2
        Else
          'If value already exists, calculate only the pair addition to the 
          'current data size
          sizeOfNewData = 2
        End If
        sizeOfNewData += (value.Length * 2)
        If _currentDataSize + sizeOfNewData <= SIZE_LIMIT Then
          _currentDataSize += sizeOfNewData
          bAllowAdd = True
        End If
      End If

      Return bAllowAdd

    End Function

    ''' <summary>
    ''' Callers must hold _root. A replacement charges only the value difference, since the name
    ''' stays counted. Example: "Dark" (8 bytes) replaced by "Light" (10 bytes) raises the total by
    ''' 2. A replacement that would pass the limit is ignored and the old value stays.
    ''' </summary>
    Private Sub ResolveAddOrReplace(ByVal name As String, ByVal value As String)

      Dim currentValue As String = _wrappedCollection.Get(name)

      If currentValue Is Nothing Then
        'Add value if not already present
        If AllowAdd(name, value) Then
          _wrappedCollection.Add(name, value)
        End If
      Else

        Dim newDataSize As Integer = _currentDataSize
        'existing, will be removed
        newDataSize -= currentValue.Length * 2
        Dim updatedDataSize As Integer = newDataSize + value.Length * 2

        If updatedDataSize <= SIZE_LIMIT Then
          _wrappedCollection.Set(name, value)
          _currentDataSize = updatedDataSize
        End If

      End If

    End Sub

#End Region

#Region "Public Methods"

    'NotSupported
    Public Overloads Sub Add(ByVal c As NameValueCollection)
      ' Bulk add is not offered. Values entering any other way would not be counted in
      ' _currentDataSize.
      Throw New NotImplementedException("This member is not available in the " & _
        "current implementation.")
    End Sub

    Public Overloads Sub Add(ByVal name As String, ByVal value As String)

      If name Is Nothing OrElse value Is Nothing Then
        Throw New ArgumentNullException
      End If

      SyncLock _root
        If AllowAdd(name, value) Then
          _wrappedCollection.Add(name, value)
        End If
      End SyncLock

    End Sub

    Public Overrides Sub Clear()

      SyncLock _root
        _wrappedCollection.Clear()
        ' The size total must return to zero with the data, or later adds would be refused against
        ' stale usage.
        _currentDataSize = 0
      End SyncLock

    End Sub

    Public Sub CopyTo(ByVal dest As Array, ByVal index As Integer)
      SyncLock _root
        _wrappedCollection.CopyTo(dest, index)
      End SyncLock
    End Sub

    Public Overrides Function [Get](ByVal index As Integer) As String
      SyncLock _root
        Return _wrappedCollection.Get(index)
      End SyncLock
    End Function

    Public Overrides Function [Get](ByVal name As String) As String
      SyncLock _root
        Return _wrappedCollection.Get(name)
      End SyncLock
    End Function

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
      SyncLock _root
        Return _wrappedCollection.GetEnumerator
      End SyncLock
    End Function

    Public Overrides Function GetKey(ByVal index As Integer) As String
      SyncLock _root
        Return _wrappedCollection.GetKey(index)
      End SyncLock
    End Function

    Public Overrides Function GetValues(ByVal index As Integer) As String()
      SyncLock _root
        Return _wrappedCollection.GetValues(index)
      End SyncLock
    End Function

    Public Overrides Function GetValues(ByVal name As String) As String()
      SyncLock _root
        Return _wrappedCollection.GetValues(name)
      End SyncLock
    End Function

    Public Function HasKeys() As Boolean
      SyncLock _root
        Return _wrappedCollection.HasKeys
      End SyncLock
    End Function

    Public Overrides Sub Remove(ByVal name As String)
      If name Is Nothing Then
        Throw New ArgumentNullException
      End If
      Dim existingValue As String
      SyncLock _root
        existingValue = _wrappedCollection.Get(name)
        If Not existingValue Is Nothing Then
          _wrappedCollection.Remove(name)
          ' For a name holding one value, this undoes what AllowAdd charged, so Add followed by
          ' Remove leaves the total unchanged.
          _currentDataSize -= name.Length * 2
          _currentDataSize -= existingValue.Length * 2
        End If
      End SyncLock
    End Sub

    Public Overrides Sub [Set](ByVal name As String, ByVal value As String)
      If name Is Nothing OrElse value Is Nothing Then
        Throw New ArgumentNullException
      End If
      SyncLock _root
        ResolveAddOrReplace(name, value)
      End SyncLock
    End Sub

#End Region

#End Region

  End Class

#End Region

#Region "Constructor"

#End Region

#Region "Properties"

  Public Overrides Property ApplicationName() As String
    'Standard ApplicationName used to define the Provider name 
    'within the app.config file
    Get
      Return _providerAppName
    End Get

    Set(ByVal value As String)
      ' Null or empty names are ignored and the previous name is kept. The initial value is the
      ' name of the assembly containing this provider.
      If Not String.IsNullOrEmpty(value) Then
        _providerAppName = value
      End If
    End Set
  End Property

#End Region

#Region "Methods"

#Region "Private Methods"

  ''' <summary>
  ''' _previousVersionPath acts as a cache. String.Empty means not searched yet, and Nothing means
  ''' searched with no earlier version found. After a failed search this instance never searches
  ''' again.
  ''' </summary>
  Private Function CanResolvePreviousVersion() As Boolean

    Dim bResult As Boolean = False

    If Not _previousVersionPath Is Nothing Then
      If _previousVersionPath.Length = 0 Then
        'Don't call base version of GetPreviousConfigFilePath because it has mode restrictions.
        _previousVersionPath = GetPreviousVersionPath()
      End If
      bResult = Not _previousVersionPath Is Nothing
    End If

    Return bResult

  End Function

  ''' <summary>
  ''' Only the exact type matches; an attribute derived from objectType is not counted.
  ''' </summary>
  Private Function ContainsType(ByVal collection As ICollection, _
    ByVal objectType As Type) As Boolean

    Dim bContains As Boolean = False
    Dim obj As Object

    For Each obj In collection
      If obj.GetType.Equals(objectType) Then
        bContains = True
        Exit For
      End If
    Next

    Return bContains

  End Function

  Public Function GetConfiguration() As Configuration

    Dim fileMap As ExeConfigurationFileMap = GetConfigurationFileMap()

    Return GetConfiguration(fileMap)

  End Function

  Private Function GetConfiguration(ByVal fileMap As ExeConfigurationFileMap) _
    As Configuration
    Return ConfigurationManager.OpenMappedExeConfiguration(fileMap, _
      ConfigurationUserLevel.None)
  End Function

  ''' <summary>
  ''' Every call builds a fresh map, so callers may change ExeConfigFilename without affecting other
  ''' callers.
  ''' </summary>
  Private Function GetConfigurationFileMap() As ExeConfigurationFileMap

    Dim fileMap As New ExeConfigurationFileMap

    fileMap.ExeConfigFilename = Path.Combine(ApplicationInfo.LocalUserAppDataPath, _
      CONFIG_USER)

    Return fileMap

  End Function

  'this method finds previous version folders in Local Settings
  Private Function GetPreviousVersionPath() As String

    Dim sResult As String = Nothing

    ' New Version throws if ProductVersion is not a parsable version string.
    Dim current As New Version(ApplicationInfo.ProductVersion)

    'First, validate that the current version has a previous version.
    If Not IsFirstRelease(current) Then
      'Get the user.config in the lower version folder.
      Dim previous As Version = Nothing
      Dim dirInfo As DirectoryInfo = Directory.GetParent(ApplicationInfo.LocalUserAppDataPath)
      If dirInfo.Exists Then
        Dim dirs() As DirectoryInfo = dirInfo.GetDirectories
        ' With one folder or none, no previous version is chosen.
        If dirs.Length > 1 Then
          'Go through all the directories under Local Settings
          Dim testVersion As Version = Nothing
          For Each dir As DirectoryInfo In dirs
            'Compare the directories to see which would be the most current prior 
            'version.
            testVersion = GetVersion(dir.Name)
            'Ignore directories that don't parse, aren't lower than current and 
            'lower than the previous iterated directory.
            If Not testVersion Is Nothing AndAlso testVersion < current Then
              If previous Is Nothing OrElse testVersion > previous Then
                previous = testVersion
              End If
            End If
          Next
        End If
      End If
      If Not previous Is Nothing Then
        sResult = Path.Combine(Path.Combine(dirInfo.FullName, previous.ToString), _
          CONFIG_USER)
      End If
    End If
    Return sResult
  End Function

  ''' <summary>
  ''' Returns Nothing when the previous file or the property list is empty, and Upgrade checks for
  ''' that. Found values are written into the in-memory cache and marked dirty, so the following
  ''' save stores them in the current user.config. Properties carrying
  ''' NoSettingsVersionUpgradeAttribute are skipped.
  ''' </summary>
  Private Function GetUpgradeValues(ByVal properties As SettingsPropertyCollection) _
    As SettingsPropertyValueCollection

    Dim upgradeValues As SettingsPropertyValueCollection = Nothing
    Dim spValue As SettingsPropertyValue = Nothing
    Dim userSettings As NameValueCollection = GetUserSettings(_previousVersionPath)

    Dim value As String

    'Check to see if there are current user settings
    'This check neutralizes any attempt to call this method against an unknown version
    If userSettings.Count > 0 AndAlso properties.Count > 0 Then
      value = Nothing
      'Prepare to iterate through all of the available values relative to the 
      'user-scoped settings
      upgradeValues = New SettingsPropertyValueCollection
      If _userAppSettings Is Nothing Then
        _userAppSettings = New SyncNameValueCollection(New NameValueCollection)
      End If
      For Each [property] As SettingsProperty In properties
        'Only the user scoped settings can be provided data as they're the only one 
        'that could've been modified may have been changed from the defaults and 
        'there was no "no migrate" attribute
        If IsUserScopedSetting([property]) _
          AndAlso Not ContainsType([property].Attributes.Values, _
          GetType(NoSettingsVersionUpgradeAttribute)) Then
          'If upgrade value is present, add it
          value = userSettings.Item([property].Name)
          If Not value Is Nothing Then

            'Update the in-memory cache
            If _userAppSettings.Item([property].Name) Is Nothing Then
              _userAppSettings.Add([property].Name, value)
            Else
              _userAppSettings.Item([property].Name) = value
            End If

            'Prepare the upgradeValues to be returned
            spValue = New SettingsPropertyValue([property])
            spValue.Deserialized = False
            spValue.SerializedValue = value
            spValue.IsDirty = True
            upgradeValues.Add(spValue)
          End If
        End If
      Next
    End If

    Return upgradeValues

  End Function

  Private Function GetUserAppSettingsSection() As AppSettingsSection

    Dim fileMap As ExeConfigurationFileMap = GetConfigurationFileMap()

    Return GetUserAppSettingsSection(fileMap)

  End Function

  Private Function GetUserAppSettingsSection( _
    ByVal fileMap As ExeConfigurationFileMap) As AppSettingsSection

    Dim config As Configuration = GetConfiguration(fileMap)

    If Not config Is Nothing Then
      Return config.AppSettings
    Else
      Return Nothing
    End If

  End Function

  Public Function GetUserAppSettings() As NameValueCollection

    If _userAppSettings Is Nothing Then
      LoadUserAppSettings()
    End If

    Return _userAppSettings

  End Function

  ''' <summary>
  ''' Reloads from disk when the cache was cleared by GetPropertyValues.
  ''' </summary>
  Private Function GetUserSetting(ByVal settingName As String) As String

    Dim appSettings As NameValueCollection = GetUserAppSettings()
    Dim settingValue As String = Nothing

    If appSettings.Count > 0 Then
      settingValue = appSettings(settingName)
    End If

    Return settingValue

  End Function

  ''' <summary>
  ''' Reads the given file into a plain collection, so the size limit does not apply here. Used for
  ''' the previous-version file.
  ''' </summary>
  Private Function GetUserSettings(ByVal configFile As String) As NameValueCollection

    Dim fileMap As ExeConfigurationFileMap = GetConfigurationFileMap()

    fileMap.ExeConfigFilename = configFile

    Dim userSettings As NameValueCollection = New NameValueCollection

    SyncLock _lockTarget

      Dim appSettings As AppSettingsSection = GetUserAppSettingsSection(fileMap)
      If Not appSettings Is Nothing AndAlso appSettings.Settings.Count > 0 Then
        Dim setting As KeyValueConfigurationElement
        For Each setting In appSettings.Settings
          userSettings.Add(setting.Key, setting.Value)
        Next
      End If

      Return userSettings

    End SyncLock

  End Function

  Private Function GetValue(ByVal settingProp As SettingsProperty) As _
    SettingsPropertyValue

    Dim spValue As SettingsPropertyValue = Nothing

    ' The previous file is read again on every call; nothing is cached.
    Dim userSettings As NameValueCollection = GetUserSettings(_previousVersionPath)

    Dim value As String = userSettings.Item(settingProp.Name)

    'Only returns a value if one was found in the configuration file and 
    'only for user settings
    If Not value Is Nothing AndAlso IsUserScopedSetting(settingProp) Then
      spValue = New SettingsPropertyValue(settingProp)
      spValue.Deserialized = False
      spValue.SerializedValue = value
    End If

    Return spValue

  End Function

  ''' <summary>
  ''' User-scoped settings are looked up in user.config first, then in the application's
  ''' appSettings. Others are read only from the application's appSettings. A property marked both
  ''' user and application scoped throws ConfigurationErrorsException.
  ''' </summary>
  Private Function GetValues(ByVal collection As SettingsPropertyCollection) As _
    SettingsPropertyValueCollection

    Dim value As String
    Dim returnCollection As New SettingsPropertyValueCollection
    Dim spValue As SettingsPropertyValue = Nothing
    Dim isUser As Boolean
    Dim isApplicationScoped As Boolean

    For Each prop As SettingsProperty In collection

      spValue = New SettingsPropertyValue(prop)

      isUser = IsUserScopedSetting(prop)
      isApplicationScoped = IsApplicationScopedSetting(prop)
      If isApplicationScoped Then
        If isUser Then
          Throw New ConfigurationErrorsException( _
            String.Format(CultureInfo.InvariantCulture, ERR_SCOPE_INVALID, _
            prop.Name))
        End If
      End If

      If isUser Then
        'First, check to see if a setting is available in the user configuration
        value = GetUserSetting(prop.Name)

        If value Is Nothing Then
          'Next look into the default values in the app.config
          value = ConfigurationManager.AppSettings(prop.Name)
        End If
      Else

        'Loads settings from the application config file
        value = ConfigurationManager.AppSettings(prop.Name)

      End If

      'Attempt to provide a value for all settings, user or otherwise
      'If the value is nothing, the application will wrap to the default
      If Not value Is Nothing Then
        spValue.Deserialized = False
        spValue.SerializedValue = value
      End If

      returnCollection.Add(spValue)

    Next

    Return returnCollection

  End Function

  ''' <summary>
  ''' Returns Nothing for names that are null, malformed or out of range, so callers can skip
  ''' folders that are not versions.
  ''' </summary>
  Private Function GetVersion(ByVal versionString As String) As Version

    Dim version As Version = Nothing
    Try
      version = New Version(versionString)
    Catch ex As ArgumentException
    Catch ex As FormatException
    Catch ex As OverflowException
    End Try

    Return version

  End Function

  Private Function IsApplicationScopedSetting(ByVal settingProp As SettingsProperty) _
    As Boolean
    Return ContainsType(settingProp.Attributes.Values, _
        GetType(ApplicationScopedSettingAttribute))
  End Function

  Private Function IsFirstRelease(ByVal currentVersion As Version) As Boolean

    Dim previousVersion As Version = New Version("0.0.0.0")
    Dim firstRelease As Version = New Version("1.0.0.0")

    If Not currentVersion = previousVersion AndAlso Not currentVersion = firstRelease Then
      Return False
    Else
      Return True
    End If

  End Function

  Private Function IsUserScopedSetting(ByVal settingProp As SettingsProperty) As Boolean
    Return ContainsType(settingProp.Attributes.Values, _
        GetType(UserScopedSettingAttribute))
  End Function

  ''' <summary>
  ''' Values load through the size-checked Add, so entries beyond the 1 MiB total are left out of
  ''' the cache.
  ''' </summary>
  Private Sub LoadUserAppSettings()

    _userAppSettings = New SyncNameValueCollection(New NameValueCollection)

    SyncLock _lockTarget

      Dim appSettings As AppSettingsSection = GetUserAppSettingsSection()
      If Not appSettings Is Nothing AndAlso appSettings.Settings.Count > 0 Then
        Dim setting As KeyValueConfigurationElement
        For Each setting In appSettings.Settings
          _userAppSettings.Add(setting.Key, setting.Value)
        Next
      End If

    End SyncLock

  End Sub

  ''' <summary>
  ''' Keys with no entry in the application's appSettings keep their user values. Nothing happens
  ''' when the cache has not been loaded.
  ''' </summary>
  Private Sub ResetDefaults()

    'Revert all settings that use the application settings configuration file 
    'to the default values

    'Only attempt to revert those items that already exist in the 
    'current configuration
    If Not _userAppSettings Is Nothing AndAlso _userAppSettings.Count > 0 Then

      Dim commit As Boolean = False
      Dim items() As String = _userAppSettings.AllKeys
      Dim item As String
      Dim value As String = Nothing

      'Loop through each value, attempting to retrieve the equivalent value from the 
      'app.config
      For Each item In items
        value = ConfigurationManager.AppSettings(item)
        'If a value is retrieved, update the user settings
        If Not value Is Nothing Then
          _userAppSettings(item) = value
          commit = True
        End If
      Next

      'Only commit if at least one value was changed to not waste IO cycles
      If (commit) Then
        SaveUserSettings()
      End If

    End If

  End Sub

  ''' <summary>
  ''' A missing or non-string "ProtectionProvider" entry leaves the name empty, which applies no
  ''' encryption on the next save. It is reset on every call so it follows the latest context.
  ''' </summary>
  Private Sub ResolveProtectionProvider(ByVal context As SettingsContext)
    _protectionProviderName = String.Empty
    If TypeOf (context.Item("ProtectionProvider")) Is String Then
      _protectionProviderName = CType(context.Item("ProtectionProvider"), String)
    End If
  End Sub

  Private Sub SaveValues(ByVal collection As SettingsPropertyValueCollection)

    Dim bCommit As Boolean = False
    Dim value As String
    Dim prop As SettingsProperty = Nothing

    For Each propValue As SettingsPropertyValue In collection

      If propValue.IsDirty Then

        'Only save the data if the Value was actually modified
        prop = propValue.Property

        If IsUserScopedSetting(prop) Then
          'Handle any values that differ from the default values
          If propValue.UsingDefaultValue Then
            ' Removing the entry lets later reads fall back to the application's appSettings.
            _userAppSettings.Remove(propValue.Name)
          Else

            ' A null serialized value is stored as an empty string.
            value = CStr(IIf(propValue.SerializedValue Is Nothing, _
              String.Empty, _
              CStr(propValue.SerializedValue)))
            If _userAppSettings.Get(propValue.Name) Is Nothing Then
              _userAppSettings.Add(propValue.Name, value)
            Else
              _userAppSettings(propValue.Name) = value
            End If

          End If
          'Reset the IsDirty property back to its default value of False
          propValue.IsDirty = False
          ' Only dirty user-scoped values are cleared and saved; dirty values of other scopes keep
          ' IsDirty True.
          bCommit = True
        End If
      End If
    Next

    'Save all user settings -- this only occurs if IsDirty = True
    'and the setting was added to the dictionary
    If bCommit Then
      SaveUserSettings()
    End If

  End Sub

  Private Sub SaveUserSettings()

    Dim config As Configuration = GetConfiguration()

    If Not config Is Nothing Then

      SyncLock _lockTarget

        Dim settings As AppSettingsSection = config.AppSettings
        ' The section is rebuilt from the cache, so keys removed in memory also disappear from the
        ' file.
        settings.Settings.Clear()
        Dim items() As String = _userAppSettings.AllKeys
        Dim item As String
        For Each item In items
          settings.Settings.Add(New KeyValueConfigurationElement(item, _
            _userAppSettings(item)))
        Next
        ' An already protected section keeps its current provider, and an empty provider name does
        ' not remove existing protection.
        If Not settings.SectionInformation.IsProtected AndAlso _
          _protectionProviderName.Length > 0 Then
          settings.SectionInformation.ProtectSection(_protectionProviderName)
        End If
        ' ForceSave makes Save write the section even when the configuration system sees no
        ' change.
        settings.SectionInformation.ForceSave = True
        config.Save()

      End SyncLock

    End If

  End Sub


#End Region

#Region "Public Methods"

  'Method that handles the Application Migration
  Public Function GetPreviousVersion(ByVal context As SettingsContext, _
      ByVal [property] As SettingsProperty) As SettingsPropertyValue _
      Implements _
      IApplicationSettingsProvider.GetPreviousVersion

    Dim value As SettingsPropertyValue = Nothing

    ' Returns Nothing when no earlier version folder exists, or when the property is not user
    ' scoped or has no value there.
    If CanResolvePreviousVersion() Then
      value = GetValue([property])
    End If

    Return value

  End Function

  Public Overrides Function GetPropertyValues(ByVal context As SettingsContext, _
    ByVal collection As SettingsPropertyCollection) As SettingsPropertyValueCollection

    'First, reset the application settings so they're reloaded
    _userAppSettings = Nothing

    ' Because the cache was cleared, each call re-reads user.config and unsaved in-memory changes
    ' are dropped.
    Return GetValues(collection)

  End Function

  Public Overrides Sub Initialize(ByVal name As String, ByVal config As _
    NameValueCollection)

    'These lines are included to overcome a bug when using this provider within
    '.NET 3.0 WPF applications.
    If String.IsNullOrEmpty(name) Then
      ' ProviderBase.Initialize rejects a null or empty name, so the fixed provider name is used
      ' instead.
      MyBase.Initialize(PROVIDER_NAME, config)
    Else
      MyBase.Initialize(name, config)
    End If

  End Sub

  Public Sub Reset(ByVal context As SettingsContext) Implements _
    IApplicationSettingsProvider.Reset

    ResolveProtectionProvider(context)

    ResetDefaults()

  End Sub

  Public Overrides Sub SetPropertyValues(ByVal context As SettingsContext, _
    ByVal collection As SettingsPropertyValueCollection)

    ResolveProtectionProvider(context)

    SaveValues(collection)

  End Sub

  Public Sub Upgrade(ByVal context As SettingsContext, ByVal properties As _
    SettingsPropertyCollection) Implements IApplicationSettingsProvider.Upgrade

    If CanResolvePreviousVersion() Then
      Dim collUpgradeValues As SettingsPropertyValueCollection = _
        GetUpgradeValues(properties)
      If Not collUpgradeValues Is Nothing Then
        ' Saving goes through SetPropertyValues, so the context's protection provider also applies
        ' to upgraded values.
        SetPropertyValues(context, collUpgradeValues)
      End If
    End If

  End Sub

#End Region

#End Region

End Class
End Namespace
