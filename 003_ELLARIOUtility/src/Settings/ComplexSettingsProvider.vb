' Stores .NET application settings in a per-user user.config under
' ApplicationUtility.ApplicationInfo.LocalUserAppDataPath. String-serialized values go into
' appSettings, and other values go as XML into a ClientSettingsSection named by rootsection.
' GetPropertyValues clears the in-memory cache _userAppSettings and rebuilds it from that file.
' Each property is read from the cache first and then from the application's own
' ConfigurationManager.AppSettings. SetPropertyValues copies dirty user-scoped values into the
' cache and writes them back, and can encrypt both sections with a protection provider taken from
' the context. Upgrade and GetPreviousVersion find the newest sibling version folder below the
' current version and read its user.config the same way.
#Region " Imports "

Imports System.Configuration
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Collections.Specialized
Imports System.IO
Imports System.Globalization

#End Region

#Region " ComplexSettingsProvider "

Namespace Settings

    ''' <summary>
    ''' Settings provider whose user-scoped values live in the cache _userAppSettings, keyed by
    ''' property name and holding serialized strings; application-scoped values are only ever read
    ''' from the application's own configuration through ConfigurationManager.AppSettings.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class ComplexSettingsProvider
        Inherits SettingsProvider
        Implements IApplicationSettingsProvider

        ''' <summary>
        ''' An empty _protectionProviderName means no section encryption. An empty
        ''' _previousVersionPath means the previous version has not been looked up yet;
        ''' CanResolvePreviousVersion treats Nothing as "looked up, none found".
        ''' </summary>
        Public Sub New()
            _providerAppName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
            _protectionProviderName = String.Empty
            _previousVersionPath = String.Empty
        End Sub

#Region " Private Members "

        ''' <summary>
        ''' Name passed to the base Initialize when the host supplies no provider name.
        ''' </summary>
        Private Const PROVIDER_NAME As String = "UserAppSettingsProvider"
        Private Const CONFIG_EXTENSION As String = ".config"
        ''' <summary>
        ''' File name used both for the current user file and for the file looked up in a previous
        ''' version's folder.
        ''' </summary>
        Private Const CONFIG_USER As String = "user.config"
        Private Const ERR_SCOPE_INVALID As String = "The setting: {0}, has an invalid scope."
        ''' <summary>
        ''' Byte budget of the cache, 1024 * 1024, where each character of a key or value counts as
        ''' 2 bytes; 524288 characters in all fit.
        ''' </summary>
        Private Const SIZE_LIMIT As Integer = 1048576

        ''' <summary>
        ''' GetPropertyValues overwrites this with any non-empty SettingsKey, and the new name then
        ''' applies to every later load and save on this instance.
        ''' </summary>
        Private rootsection As String = "general"
        ''' <summary>
        ''' Name of a placeholder SettingElement that GetConfiguration puts into every client
        ''' section; LoadXmlSettings loads it like any other element, with an empty value.
        ''' </summary>
        Private rootitem As String = "settings"

        Private _groupName As String = ""

        Private _providerAppName As String
        ''' <summary>
        ''' Nothing means the cache is not loaded; GetPropertyValues sets it to Nothing on every
        ''' call so the next read reloads from disk.
        ''' </summary>
        Private _userAppSettings As SyncNameValueCollection

        Private _protectionProviderName As String

        ''' <summary>
        ''' Held while the cache is filled from a file and while the file is rewritten, so a load
        ''' never sees a half-written save from another thread using this instance.
        ''' </summary>
        Private _lockTarget As New Object

        Private _previousVersionPath As String

        Private _settingsKey As String = ""

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Resolves the path lazily and at most once. An empty field triggers
        ''' GetPreviousVersionPath, which stores Nothing when no older folder exists, so later calls
        ''' skip the directory scan and return False.
        ''' </summary>
        Private Function CanResolvePreviousVersion() As Boolean
            Dim canResolve As Boolean = False
            If Me._previousVersionPath IsNot Nothing Then
                If Me._previousVersionPath.Length = 0 Then
                    Me._previousVersionPath = Me.GetPreviousVersionPath
                End If
                canResolve = Not Me._previousVersionPath Is Nothing
            End If
            Return canResolve
        End Function

        ''' <summary>
        ''' Compares exact runtime types, so an attribute derived from objectType does not count; an
        ''' empty collection returns False.
        ''' </summary>
        Private Function ContainsType(ByVal collection As ICollection, ByVal objectType As Type) As Boolean
            Dim isContained As Boolean = False
            For Each obj As Object In collection
                If obj.GetType.Equals(objectType) Then
                    isContained = True
                    Exit For
                End If
            Next
            Return isContained
        End Function

        ' Gets the configuration.
        Public Function GetConfiguration() As System.Configuration.Configuration
            ' Opens the current user.config, creating it or adding the client section and
            ' placeholder when they are missing.
            Dim fileMap As ExeConfigurationFileMap = Me.GetConfigurationFileMap
            Return Me.GetConfiguration(fileMap)
        End Function

        ' Gets the configuration.
        Private Function GetConfiguration(ByVal fileMap As ExeConfigurationFileMap) As System.Configuration.Configuration
            ' Save is set only when the client section, the placeholder element or its value had
            ' to be created, so an already complete file is not rewritten.
            Dim Save As Boolean
            ' With ConfigurationUserLevel.None the mapped user.config is opened as a standalone
            ' exe configuration, without the roaming and local user levels layered on top.
            Dim config As System.Configuration.Configuration = _
                  ConfigurationManager.OpenMappedExeConfiguration(fileMap, _
                      ConfigurationUserLevel.None)
            ' After this Save the file exists, so HasFile is True below and the structure is
            ' completed in the same call; the version key also becomes an appSettings entry that
            ' LoadStringSettings loads into the cache.
            If Not config.HasFile Then
                ' Save a version marker if this is first time.
                config.AppSettings.Settings.Add("version", My.Application.Info.Version.ToString)
                config.Save()
            End If

            If config.HasFile Then
                ' DirectCast yields Nothing for a missing section but throws InvalidCastException
                ' if a section of that name exists with another type.
                Dim clientSection As ClientSettingsSection = DirectCast(config.Sections(Me.rootsection), ClientSettingsSection)
                If clientSection Is Nothing Then
                    clientSection = New ClientSettingsSection
                    config.Sections.Add(Me.rootsection, clientSection)
                    Save = True
                End If
                Dim element As SettingElement

                element = clientSection.Settings.Get(Me.rootitem)

                If element Is Nothing Then
                    element = New SettingElement(Me.rootitem, SettingsSerializeAs.Xml)
                    clientSection.Settings.Add(element)
                    Save = True
                End If

                ' LoadXmlSettings reads ValueXml.InnerXml of every element, so each element needs
                ' a value node, even an empty <value/>.
                If element.Value.ValueXml Is Nothing Then
                    element.Value.ValueXml = New XmlDocument().CreateElement("value")
                    Save = True
                End If

                If Save Then
                    config.Save()
                End If


            End If

            Return config
        End Function

        ''' <summary>
        ''' Shared so other code can locate the user file; GetUserSettings takes this map and
        ''' replaces ExeConfigFilename to read a different file.
        ''' </summary>
        Public Shared Function GetConfigurationFileMap() As ExeConfigurationFileMap
            Dim fileMap As New ExeConfigurationFileMap
            fileMap.ExeConfigFilename = Path.Combine(ELLARIO.Utility.ApplicationUtility.ApplicationInfo.LocalUserAppDataPath, CONFIG_USER)
            Return fileMap
        End Function

        Private Function GetPreviousVersionPath() As String
            Dim previousPath As String = Nothing

            Dim currentVersion As Version = New Version(ApplicationUtility.ApplicationInfo.ProductVersion)
            If Not Me.IsFirstRelease(currentVersion) Then
                Dim previousVersion As Version = Nothing

                Dim productFolder As DirectoryInfo = Directory.GetParent(ApplicationUtility.ApplicationInfo.LocalUserAppDataPath)

                If productFolder.Exists Then
                    Dim siblings As DirectoryInfo() = productFolder.GetDirectories()

                    ' With one subfolder or none, no search is made and previousVersion stays
                    ' Nothing.
                    If siblings.Length > 1 Then
                        Dim siblingVersion As Version = Nothing
                        For Each sibling As DirectoryInfo In siblings
                            siblingVersion = Me.GetVersion(sibling.Name)
                            If siblingVersion IsNot Nothing AndAlso siblingVersion < currentVersion Then
                                If previousVersion Is Nothing OrElse siblingVersion > previousVersion Then
                                    previousVersion = siblingVersion
                                End If
                            End If
                        Next sibling
                    End If
                End If

                If previousVersion IsNot Nothing Then
                    previousPath = Path.Combine(Path.Combine(productFolder.FullName, previousVersion.ToString), CONFIG_USER)
                End If
            End If

            Return previousPath
        End Function

        ''' <summary>
        ''' Loads every value from the previous file. Each user-scoped property that has a stored
        ''' value and lacks NoSettingsVersionUpgradeAttribute is copied into the cache and returned
        ''' as a dirty value. Returns Nothing when either side is empty, which makes Upgrade do
        ''' nothing.
        ''' </summary>
        Private Function GetUpgradeValues(ByVal properties As SettingsPropertyCollection) As SettingsPropertyValueCollection
            Dim collection As SettingsPropertyValueCollection = Nothing
            Dim setting As SettingsPropertyValue = Nothing

            ' Load previous user app settings.
            Dim userSettings As NameValueCollection = GetUserSettings( _
                Me._previousVersionPath)
            If userSettings.Count > 0 AndAlso properties.Count > 0 Then
                Dim value As String = Nothing

                collection = New SettingsPropertyValueCollection()

                ' The cache can still be Nothing here if no user-scoped property has been read
                ' yet, so it is created empty for the writes below.
                If Me._userAppSettings Is Nothing Then
                    Me._userAppSettings = New SyncNameValueCollection( _
                        New NameValueCollection())
                End If

                For Each prop As SettingsProperty In properties
                    If Me.IsUserScopedSetting(prop) AndAlso _
                        Not Me.ContainsType(prop.Attributes.Values, _
                            GetType(NoSettingsVersionUpgradeAttribute)) Then

                        value = userSettings.Item(prop.Name)
                        If value IsNot Nothing Then

                            ' A new name goes through Add and an existing one through the Item
                            ' setter, which replaces the value and keeps the size count right.
                            If Me._userAppSettings.Item(prop.Name) Is Nothing Then
                                Me._userAppSettings.Add(prop.Name, value)
                            Else
                                Me._userAppSettings.Item(prop.Name) = value
                            End If

                            setting = New SettingsPropertyValue(prop)
                            setting.Deserialized = False
                            setting.SerializedValue = value
                            ' Deserialized before it is marked dirty, since Mono serializes a
                            ' dirty value again from PropertyValue.
                            setting.PropertyValue = setting.PropertyValue
                            ' Dirty values are the only ones SaveValues copies and writes, so this
                            ' flag is what makes the upgraded value reach the current file.
                            setting.IsDirty = True
                            collection.Add(setting)

                        End If
                    End If
                Next prop
            End If

            Return collection
        End Function

        ''' <summary>
        ''' Reading goes through GetConfiguration, so the current user file is created or completed
        ''' first.
        ''' </summary>
        Private Function GetUserAppSettingsSection() As AppSettingsSection
            Dim fileMap As ExeConfigurationFileMap = Me.GetConfigurationFileMap
            Return Me.GetUserAppSettingsSection(fileMap)
        End Function

        Private Function GetUserAppSettingsSection(ByVal fileMap As ExeConfigurationFileMap) As AppSettingsSection
            Dim config As System.Configuration.Configuration = Me.GetConfiguration(fileMap)
            If config IsNot Nothing Then
                Return config.AppSettings
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads the cache on first use and returns the same instance afterwards, until
        ''' GetPropertyValues clears it.
        ''' </summary>
        Public Function GetUserAppSettings(ByVal groupName As String, ByVal sectionName As String) As NameValueCollection
            If Me._userAppSettings Is Nothing Then
                Me.LoadUserAppSettings()
            End If
            Return Me._userAppSettings
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty cache or a missing name, which makes GetValues fall back to
        ''' the application configuration.
        ''' </summary>
        Private Function GetUserSetting(ByVal groupName As String, ByVal sectionName As String, ByVal settingName As String) As String
            Dim settingValue As String = Nothing
            Dim userSettings As NameValueCollection = Me.GetUserAppSettings(groupName, sectionName)
            If userSettings.Count > 0 Then
                settingValue = userSettings.Item(settingName)
            End If
            Return settingValue
        End Function

        ''' <summary>
        ''' Builds a separate cache for any config file, such as the previous version's, leaving
        ''' _userAppSettings untouched. Because it goes through GetConfiguration, a missing file at
        ''' configFile is first created with the version key and placeholder section.
        ''' </summary>
        Private Function GetUserSettings(ByVal configFile As String) As NameValueCollection
            Dim fileMap As ExeConfigurationFileMap = _
                Me.GetConfigurationFileMap
            fileMap.ExeConfigFilename = configFile

            Dim userAppSettings As New SyncNameValueCollection(New NameValueCollection)
            SyncLock Me._lockTarget
                Me.LoadStringSettings(fileMap, userAppSettings)
                Me.LoadXmlSettings(fileMap, userAppSettings)
            End SyncLock
            Return userAppSettings
        End Function

        ''' <summary>
        ''' Reloads the whole previous file on every call and returns a value only for a user-scoped
        ''' property stored there; otherwise it returns Nothing.
        ''' </summary>
        Private Function GetValue(ByVal settingProp As SettingsProperty) As SettingsPropertyValue
            Dim setting As SettingsPropertyValue = Nothing
            Dim userSettings As NameValueCollection = _
                    Me.GetUserSettings(Me._previousVersionPath)
            Dim value As String = userSettings(settingProp.Name)
            If value IsNot Nothing AndAlso Me.IsUserScopedSetting(settingProp) Then
                setting = New SettingsPropertyValue(settingProp)
                setting.Deserialized = False
                setting.SerializedValue = value
            End If
            Return setting
        End Function

        ''' <summary>
        ''' Every property gets an entry, and one with no stored value keeps its default. A
        ''' user-scoped property is looked up in the cache, then in the application's AppSettings. A
        ''' property without UserScopedSettingAttribute is read from AppSettings only. A property
        ''' carrying both scope attributes throws ConfigurationErrorsException.
        ''' </summary>
        Private Function GetValues(ByVal groupName As String, ByVal sectionName As String, ByVal collection As SettingsPropertyCollection) As SettingsPropertyValueCollection

            Dim values As New SettingsPropertyValueCollection()
            Dim value As String
            Dim isApplicationScoped As Boolean
            Dim isUserScoped As Boolean
            Dim result As SettingsPropertyValue = Nothing

            For Each prop As SettingsProperty In collection

                result = New SettingsPropertyValue(prop)

                isUserScoped = Me.IsUserScopedSetting(prop)
                isApplicationScoped = Me.IsApplicationScopedSetting(prop)

                If isApplicationScoped Then
                    If isUserScoped Then
                        Throw New ConfigurationErrorsException( _
                            String.Format(CultureInfo.InvariantCulture, _
                                ERR_SCOPE_INVALID, prop.Name))
                    End If
                End If

                If isUserScoped Then
                    value = Me.GetUserSetting(groupName, sectionName, prop.Name)
                    If value Is Nothing Then
                        value = ConfigurationManager.AppSettings(prop.Name)
                    End If
                Else
                    value = ConfigurationManager.AppSettings(prop.Name)
                End If

                ' Deserialized = False with a SerializedValue makes SettingsPropertyValue convert
                ' the string according to SerializeAs the first time PropertyValue is read.
                If value IsNot Nothing Then
                    result.Deserialized = False
                    result.SerializedValue = value
                End If

                values.Add(result)

            Next prop
            Return values
        End Function

        ''' <summary>
        ''' Returns Nothing instead of throwing for folder names that are not versions, such as
        ''' "logs", "1" (a single component) or a component too large for Int32.
        ''' </summary>
        Private Function GetVersion(ByVal versionString As String) As Version
            Dim value As Version = Nothing
            Try
                value = New Version(versionString)
            Catch ex As ArgumentException
                ' Intentionally left blank.
            Catch format As FormatException
                ' Intentionally left blank.
            Catch overflow As System.OverflowException
                ' Intentionally left blank.
            End Try
            Return value
        End Function

        Private Function IsApplicationScopedSetting(ByVal settingProp As SettingsProperty) As Boolean
            Return ContainsType(settingProp.Attributes.Values, GetType(ApplicationScopedSettingAttribute))
        End Function

        Private Function IsFirstRelease(ByVal currentVersion As Version) As Boolean
            Dim version000 As New Version(0, 0, 0, 0)
            Dim version100 As New Version(1, 0, 0, 0)

            If Not currentVersion = version000 AndAlso _
              Not currentVersion = version100 Then
                Return False
            End If

            Return True
        End Function

        Private Function IsUserScopedSetting(ByVal settingProp As SettingsProperty) As Boolean
            Return ContainsType(settingProp.Attributes.Values, GetType(UserScopedSettingAttribute))
        End Function

        ''' <summary>
        ''' Fills the shared cache from the current user file: first the appSettings strings, then
        ''' the client section's XML values. Both passes run under _lockTarget.
        ''' </summary>
        Private Sub LoadUserAppSettings()

            If Me._userAppSettings Is Nothing Then
                Me._userAppSettings = New SyncNameValueCollection( _
                    New NameValueCollection())
            End If

            SyncLock Me._lockTarget
                Me.LoadStringSettings()
                Me.LoadXmlSettings()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Overload used by GetUserSettings to load strings from an arbitrary file into a separate
        ''' collection.
        ''' </summary>
        Private Sub LoadStringSettings(ByVal filemap As ExeConfigurationFileMap, ByRef userAppSettings As SyncNameValueCollection)
            Dim appSettings As AppSettingsSection = _
                Me.GetUserAppSettingsSection(filemap)

            Me.LoadStringSettings(appSettings, userAppSettings)
        End Sub

        Private Sub LoadStringSettings()
            Dim appSettings As AppSettingsSection = Me.GetUserAppSettingsSection()
            Me.LoadStringSettings(appSettings, Me._userAppSettings)
        End Sub

        ''' <summary>
        ''' Each entry goes through SyncNameValueCollection.Add, so entries that would push the
        ''' total over SIZE_LIMIT are dropped without an error.
        ''' </summary>
        Private Sub LoadStringSettings(ByVal appSettings As AppSettingsSection, ByVal userAppSettings As SyncNameValueCollection)
            ' Load string type settings.
            If appSettings IsNot Nothing AndAlso _
                appSettings.Settings.Count > 0 Then
                For Each keyItem As KeyValueConfigurationElement In appSettings.Settings
                    userAppSettings.Add(keyItem.Key, keyItem.Value)
                Next
            End If
        End Sub

        Private Sub LoadXmlSettings()
            Me.LoadXmlSettings(Me.GetConfiguration, Me._userAppSettings)
        End Sub

        Private Sub LoadXmlSettings(ByVal filemap As ExeConfigurationFileMap, ByVal userAppSettings As SyncNameValueCollection)
            Dim config As System.Configuration.Configuration = Me.GetConfiguration(filemap)
            Me.LoadXmlSettings(config, userAppSettings)
        End Sub

        ''' <summary>
        ''' Stores the inner XML of each element's value node. For a string-serialized element this
        ''' is its escaped text, and for an XML-serialized one it is the serialized object's root
        ''' element.
        ''' </summary>
        Private Sub LoadXmlSettings(ByVal config As System.Configuration.Configuration, ByVal userAppSettings As SyncNameValueCollection)
            ' Load xml type settings.
            Dim clientSection As ClientSettingsSection = TryCast(config.Sections(Me.rootsection), ClientSettingsSection)

            Dim element As SettingElement

            For Each element In clientSection.Settings
                userAppSettings.Add(element.Name, element.Value.ValueXml.InnerXml)
            Next

        End Sub

        ' Called when a reset is requested.
        Private Sub ResetDefaults()
            ' For each cached key that the application configuration also defines, the cache takes
            ' the application's value. The save then runs with no collection, which updates only
            ' appSettings entries already in the user file; XML values in the client section are
            ' left as they are.
            If Me._userAppSettings IsNot Nothing AndAlso _
                Me._userAppSettings.Count > 0 Then
                Dim save As Boolean = False
                Dim keys As String() = Me._userAppSettings.AllKeys
                Dim value As String = Nothing
                For Each key As String In keys
                    value = ConfigurationManager.AppSettings(key)
                    If value IsNot Nothing Then
                        Me._userAppSettings.Item(key) = value
                        save = True
                    End If
                Next key
                If save Then
                    Me.SaveUserSettings(collection:=Nothing)
                End If
            End If
        End Sub

        ' Reads the name of the protection provider from the context.
        Private Sub ResolveProtectionProvider(ByVal context As SettingsContext)
            ' Cleared first, so a context without a string ProtectionProvider turns encryption off
            ' for the following save.
            _protectionProviderName = String.Empty
            If TypeOf context("ProtectionProvider") Is String Then
                _protectionProviderName = _
                    CStr(context("ProtectionProvider"))
            End If
        End Sub

        ' Called to store setting values.
        Private Sub SaveValues(ByVal collection As SettingsPropertyValueCollection)
            ' Copies only dirty user-scoped values into the cache and clears their dirty flag,
            ' then writes the file once if any changed. It expects the cache to be loaded, which
            ' GetPropertyValues does as soon as it reads a user-scoped property.
            Dim save As Boolean = False
            Dim serializedValue As String
            Dim prop As SettingsProperty = Nothing
            For Each setting As SettingsPropertyValue In collection
                If setting.IsDirty Then
                    prop = setting.Property
                    If Me.IsUserScopedSetting(prop) Then
                        serializedValue = Me.GetSerializedValue(setting)
                        If Me._userAppSettings.Get(setting.Name) Is Nothing Then
                            Me._userAppSettings.Add(setting.Name, serializedValue)
                        Else
                            Me._userAppSettings.Item(setting.Name) = serializedValue
                        End If
                        setting.IsDirty = False
                        save = True
                    End If
                End If
            Next
            If save Then
                Me.SaveUserSettings(collection)
            End If
        End Sub

        ''' <summary>
        ''' Writes the value as an appSettings entry. A SerializedValue is used if present,
        ''' otherwise Convert.ToString of PropertyValue; an existing key is updated in place, and a
        ''' new key is added.
        ''' </summary>
        Private Function GetStringElement(ByVal appSection As AppSettingsSection, ByVal prop As SettingsPropertyValue) As KeyValueConfigurationElement
            Dim AppElement As KeyValueConfigurationElement = appSection.Settings(prop.Name)
            Dim propvalue As String

            If prop.SerializedValue Is Nothing Then
                propvalue = Convert.ToString(prop.PropertyValue)
            Else
                propvalue = prop.SerializedValue.ToString()
            End If

            If AppElement Is Nothing Then
                AppElement = New KeyValueConfigurationElement(prop.Name, propvalue)
                appSection.Settings.Add(AppElement)
            Else
                AppElement.Value = propvalue
            End If

            Return AppElement
        End Function

        ''' <summary>
        ''' Finds or adds the element, then always gives it a fresh &lt;value&gt; node so earlier
        ''' content is discarded. A string-serialized value is stored as escaped inner text. Any
        ''' other value is run through XmlSerializer with the supplied namespaces, and its root
        ''' element is stored inside &lt;value&gt;.
        ''' </summary>
        Private Function GetXmlElement(ByVal clientSection As ClientSettingsSection, ByVal ns As XmlSerializerNamespaces, ByVal prop As SettingsPropertyValue) As SettingElement
            Dim Element As SettingElement = clientSection.Settings.Get(prop.Name)

            If Element Is Nothing Then
                Element = New SettingElement(prop.Name, prop.Property.SerializeAs)
                clientSection.Settings.Add(Element)
            End If
            Element.Value.ValueXml = New XmlDocument().CreateElement("value")

            If prop.Property.SerializeAs = SettingsSerializeAs.String Then

                If prop.SerializedValue Is Nothing Then
                    Element.Name = prop.Name
                    Element.Value.ValueXml.InnerText = Convert.ToString(prop.PropertyValue)
                Else
                    Element.Name = prop.Name
                    Element.Value.ValueXml.InnerText = prop.SerializedValue.ToString()
                End If

            Else

                Dim xs As New XmlSerializer(prop.Property.PropertyType)

                Using ms As New System.IO.MemoryStream
                    xs.Serialize(ms, prop.PropertyValue, ns)
                    ' XmlDocument.Load reads from the current position, so the stream is rewound
                    ' after Serialize leaves it at the end.
                    ms.Seek(0, IO.SeekOrigin.Begin)
                    Dim xml As New XmlDocument
                    xml.Load(ms)


                    Element.Value.ValueXml.InnerXml = xml.DocumentElement.OuterXml

                End Using

            End If

            Return Element
        End Function

        ''' <summary>
        ''' Produces the string kept in the cache. A non-string value is serialized with
        ''' XmlSerializer into the same root-element XML that GetXmlElement writes to the file.
        ''' </summary>
        Private Function GetSerializedValue(ByVal settingValue As System.Configuration.SettingsPropertyValue) As String
            Dim value As String

            If settingValue.Property.SerializeAs = SettingsSerializeAs.String Then

                value = IIf(settingValue.SerializedValue Is Nothing, _
                    String.Empty, Convert.ToString(settingValue.PropertyValue)).ToString()

            Else

                Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces()
                ' Mapping the empty prefix to the empty namespace makes XmlSerializer leave the
                ' xsi and xsd declarations off the root element.
                ns.Add("", "")

                Dim xs As XmlSerializer = New XmlSerializer(settingValue.Property.PropertyType)

                Using ms As New System.IO.MemoryStream
                    xs.Serialize(ms, settingValue.PropertyValue, ns)
                    ms.Seek(0, IO.SeekOrigin.Begin)
                    Dim xml As New XmlDocument
                    xml.Load(ms)
                    value = xml.DocumentElement.OuterXml
                End Using

            End If

            Return value
        End Function

        ' Saves the configuration to the config file.
        Private Sub SaveUserSettings(ByVal collection As SettingsPropertyValueCollection)

            ' Runs in two modes. With a collection, it writes each cached key that the collection
            ' also contains. With Nothing, as from ResetDefaults, it only refreshes appSettings
            ' entries that already exist in the user file and in the application configuration.
            Dim ElementKey As String
            Dim prop As SettingsPropertyValue

            ' The configuration is reopened from disk, so anything written below is merged into
            ' the file's current content, not into an earlier snapshot.
            Dim config As System.Configuration.Configuration = Me.GetConfiguration()
            If config IsNot Nothing Then
                SyncLock Me._lockTarget

                    Dim clientSection As ClientSettingsSection = TryCast(config.Sections(Me.rootsection), ClientSettingsSection)
                    Dim appSection As AppSettingsSection = config.AppSettings
                    ' Create a namespace and add an empty entry to overcome
                    ' the .Net bug that adds unnecessary namespace attributes.
                    Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces
                    ns.Add("", "")

                    For Each ElementKey In Me._userAppSettings.AllKeys

                        ' In this mode entries are never added, and the client section is not
                        ' touched.
                        If collection Is Nothing Then
                            If appSection.Settings(ElementKey) IsNot Nothing AndAlso _
                                ConfigurationManager.AppSettings(ElementKey) IsNot Nothing Then
                                appSection.Settings(ElementKey).Value = Me._userAppSettings.Get(ElementKey)
                            End If
                            Continue For
                        End If

                        ' Keys the collection does not hold, such as the version key or settings
                        ' of other classes, give Nothing and are skipped, so their file entries
                        ' stay as they are.
                        prop = collection.Item(ElementKey)

                        If prop Is Nothing Then
                            Continue For
                        End If

                        ' The written value comes from prop and not from the cache entry; every
                        ' SerializeAs other than String goes to the client section as XML.
                        If prop.Property.SerializeAs = SettingsSerializeAs.String Then
                            ' Add AppElement to config
                            GetStringElement(appSection, prop)
                        Else
                            GetXmlElement(clientSection, ns, prop)
                        End If

                    Next

                    ' A section is encrypted only once; an already protected section, or an empty
                    ' provider name, leaves it as it is.
                    If Not clientSection.SectionInformation.IsProtected AndAlso Me._protectionProviderName.Length > 0 Then
                        clientSection.SectionInformation.ProtectSection(Me._protectionProviderName)
                    End If

                    ' ForceSave makes config.Save write the section even when the configuration
                    ' system sees no change in it.
                    clientSection.SectionInformation.ForceSave = True

                    If Not appSection.SectionInformation.IsProtected AndAlso Me._protectionProviderName.Length > 0 Then
                        appSection.SectionInformation.ProtectSection(Me._protectionProviderName)
                    End If

                    appSection.SectionInformation.ForceSave = True

                    ' Save the application configuration file.
                    config.Save()
                End SyncLock
            End If

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Returns Nothing when there is no previous version folder or the property has no value
        ''' there.
        ''' </summary>
        Public Function GetPreviousVersion(ByVal context As SettingsContext, ByVal [property] As System.Configuration.SettingsProperty) As System.Configuration.SettingsPropertyValue Implements System.Configuration.IApplicationSettingsProvider.GetPreviousVersion
            Dim setting As SettingsPropertyValue = Nothing
            If Me.CanResolvePreviousVersion() Then
                setting = Me.GetValue([property])
            End If
            Return setting
        End Function

        ''' <summary>
        ''' Clearing the cache makes every read reflect the file at that moment; the reload happens
        ''' inside GetValues on the first user-scoped property.
        ''' </summary>
        Public Overrides Function GetPropertyValues(ByVal context As System.Configuration.SettingsContext, _
            ByVal collection As System.Configuration.SettingsPropertyCollection) _
            As System.Configuration.SettingsPropertyValueCollection

            Me._userAppSettings = Nothing
            Dim groupName As String = ""
            Dim sectionName As String = ""

            If context.ContainsKey("SettingsKey") Then
                _settingsKey = context("SettingsKey").ToString
                If Not _settingsKey = "" Then
                    ' Because rootsection changes before any reload, the client section named by
                    ' this key is read, and GetConfiguration creates it if it is missing.
                    rootsection = _settingsKey
                End If
            End If

            If context.ContainsKey("GroupName") Then
                _groupName = context("GroupName").ToString
            End If

            If context.ContainsKey("SettingsClassType") Then
            End If

            Return Me.GetValues(groupName, sectionName, collection)
        End Function

        ''' <summary>
        ''' The base ProviderBase.Initialize throws on a null or empty name, so such a name is
        ''' replaced by PROVIDER_NAME.
        ''' </summary>
        Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
            If String.IsNullOrEmpty(name) Then
                MyBase.Initialize(PROVIDER_NAME, config)
                Return
            End If
            MyBase.Initialize(name, config)
        End Sub

        ''' <summary>
        ''' The protection provider is resolved first because ResetDefaults may save and encrypt the
        ''' sections.
        ''' </summary>
        Public Sub Reset(ByVal context As System.Configuration.SettingsContext) _
            Implements System.Configuration.IApplicationSettingsProvider.Reset
            Me.ResolveProtectionProvider(context)
            Me.ResetDefaults()
        End Sub

        ''' <summary>
        ''' The protection provider is read from the context before the save, so each call can
        ''' switch encryption on or off.
        ''' </summary>
        Public Overrides Sub SetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal collection As System.Configuration.SettingsPropertyValueCollection)
            Me.ResolveProtectionProvider(context)
            Me.SaveValues(collection)
        End Sub

        ''' <summary>
        ''' Previous values go through SetPropertyValues, so they are saved with the protection
        ''' provider from this context and then carry clear dirty flags.
        ''' </summary>
        Public Sub Upgrade(ByVal context As System.Configuration.SettingsContext, ByVal properties As System.Configuration.SettingsPropertyCollection) _
            Implements System.Configuration.IApplicationSettingsProvider.Upgrade
            If Me.CanResolvePreviousVersion() Then
                Dim collection As SettingsPropertyValueCollection = _
                    Me.GetUpgradeValues(properties)
                If collection IsNot Nothing Then
                    Me.SetPropertyValues(context, collection)
                End If
            End If
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The setter ignores null or empty names. The getter falls back to the product name only
        ''' when the field is Nothing, which the constructor prevents.
        ''' </summary>
        Public Overrides Property ApplicationName() As String
            Get
                If Me._providerAppName Is Nothing Then
                    Return ApplicationUtility.ApplicationInfo.ProductName
                End If
                Return Me._providerAppName
            End Get
            Set(ByVal value As String)
                If Not String.IsNullOrEmpty(value) Then
                    Me._providerAppName = value
                End If
            End Set
        End Property

#End Region

#Region " SyncNameValueCollection "

        ' SyncNameValueCollection.
        <System.Runtime.InteropServices.ComVisible(False)> _
        Private Class SyncNameValueCollection
            Inherits NameValueCollection

            ''' <summary>
            ''' Every member locks on the wrapped collection's SyncRoot and forwards reads and
            ''' writes to _wrappedCollection.
            ''' </summary>
            Public Sub New(ByVal collectionToWrap As NameValueCollection)
                Me._wrappedCollection = collectionToWrap

                ' Make sure all instances of SyncNameValueCollection use 
                ' the same syncRoot object, so that we single-thread access
                ' to all wrapped objects.
                Me._root = CType(collectionToWrap, ICollection).SyncRoot
            End Sub

            Private _wrappedCollection As NameValueCollection

            Private _root As Object
            ''' <summary>
            ''' Running size estimate in bytes, 2 per character of keys and values, kept at or below
            ''' SIZE_LIMIT; Clear resets it to 0.
            ''' </summary>
            Private _currentDataSize As Integer

            Public Overrides ReadOnly Property AllKeys() As String()
                Get
                    SyncLock Me._root
                        Return Me._wrappedCollection.AllKeys
                    End SyncLock
                End Get
            End Property

            Public Overrides ReadOnly Property Count() As Integer
                Get
                    SyncLock Me._root
                        Return Me._wrappedCollection.Count
                    End SyncLock
                End Get
            End Property

            Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As Object
                Get
                    SyncLock Me._root
                        Return Me._wrappedCollection(index)
                    End SyncLock
                End Get
            End Property

            Default Public Overloads Property Item(ByVal name As String) As Object
                Get
                    SyncLock Me._root
                        Return Me._wrappedCollection(name)
                    End SyncLock

                End Get
                Set(ByVal value As Object)
                    ' Nothing for the name or value throws. Otherwise the value's ToString is
                    ' added or replaced within the size limit and silently ignored beyond it.
                    If name Is Nothing OrElse value Is Nothing Then
                        Throw New ArgumentNullException
                    End If

                    SyncLock Me._root
                        ResolveAddOrReplace(name, value.ToString)
                    End SyncLock
                End Set
            End Property

            Public Overrides ReadOnly Property Keys() As System.Collections.Specialized.NameObjectCollectionBase.KeysCollection
                Get
                    SyncLock Me._root
                        Return Me._wrappedCollection.Keys
                    End SyncLock
                End Get
            End Property

            ''' <summary>
            ''' Example: a new key "Theme" with value "Dark" costs 5 * 2 + 4 * 2 = 18 bytes. A key
            ''' that already exists costs 2 bytes plus the value. The add is refused if the total
            ''' would pass SIZE_LIMIT or is already at it. Callers hold the lock.
            ''' </summary>
            Private Function AllowAdd(ByVal name As String, ByVal value As String) As Boolean
                Dim canAdd As Boolean = False
                Dim sizeInBytes As Integer = 0

                If Me._currentDataSize < SIZE_LIMIT Then

                    If Me._wrappedCollection.Get(name) Is Nothing Then
                        sizeInBytes = name.Length * 2
                    Else
                        sizeInBytes = 2
                    End If

                    sizeInBytes = sizeInBytes + (value.Length * 2)

                    If (Me._currentDataSize + sizeInBytes) <= SIZE_LIMIT Then
                        Me._currentDataSize += sizeInBytes
                        canAdd = True
                    End If

                End If

                Return canAdd
            End Function

            ''' <summary>
            ''' For a replacement only the value sizes change. Example: replacing "Dark" (8 bytes)
            ''' with "Light" (10 bytes) raises the total by 2. If the new total would exceed
            ''' SIZE_LIMIT, the old value stays.
            ''' </summary>
            Private Sub ResolveAddOrReplace(ByVal name As String, ByVal value As String)
                Dim oldValue As String = Me._wrappedCollection.Get(name)
                If oldValue Is Nothing Then    ' add new key/value
                    If Me.AllowAdd(name, value) Then
                        Me._wrappedCollection.Add(name, value)
                    End If
                Else    ' replace key/value
                    Dim totalDataSize As Integer = Me._currentDataSize
                    totalDataSize = totalDataSize - (oldValue.Length * 2)
                    Dim newSize As Integer = totalDataSize + (value.Length * 2)

                    If newSize <= SIZE_LIMIT Then
                        Me._wrappedCollection.Set(name, value)
                        Me._currentDataSize = newSize
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Adding a whole collection is not supported and always throws.
            ''' </summary>
            Public Overloads Sub Add(ByVal c As NameValueCollection)
                Throw New NotImplementedException("This member is not available in the current implementation.")
            End Sub

            ''' <summary>
            ''' Nothing for either argument throws. A pair over the size limit is dropped silently,
            ''' and an existing name gets the value appended by NameValueCollection.Add.
            ''' </summary>
            Public Overloads Sub Add(ByVal name As String, ByVal value As String)

                If name Is Nothing OrElse value Is Nothing Then
                    Throw New ArgumentNullException
                End If

                SyncLock Me._root

                    If Me.AllowAdd(name, value) Then
                        Me._wrappedCollection.Add(name, value)
                    End If

                End SyncLock

            End Sub

            Public Overrides Sub Clear()
                SyncLock Me._root
                    Me._wrappedCollection.Clear()
                    Me._currentDataSize = 0
                End SyncLock
            End Sub

            Public Overloads Sub CopyTo(ByVal dest As Array, ByVal index As Integer)

                SyncLock Me._root
                    Me._wrappedCollection.CopyTo(dest, index)
                End SyncLock

            End Sub

            Public Overrides Function [Get](ByVal index As Integer) As String
                SyncLock Me._root
                    Return Me._wrappedCollection.Get(index)
                End SyncLock
            End Function

            Public Overrides Function [Get](ByVal name As String) As String
                SyncLock Me._root
                    Return Me._wrappedCollection.Get(name)
                End SyncLock
            End Function

            Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
                SyncLock Me._root
                    Return Me._wrappedCollection.GetEnumerator
                End SyncLock
            End Function

            Public Overrides Function GetKey(ByVal index As Integer) As String
                SyncLock Me._root
                    Return Me._wrappedCollection.GetKey(index)
                End SyncLock
            End Function

            Public Overrides Function GetValues(ByVal index As Integer) As String()
                SyncLock Me._root
                    Return Me._wrappedCollection.GetValues(index)
                End SyncLock
            End Function

            Public Overloads Overrides Function GetValues(ByVal name As String) As String()
                SyncLock Me._root
                    Return Me._wrappedCollection.GetValues(name)
                End SyncLock
            End Function

            Public Function HasKeys() As Boolean
                SyncLock Me._root
                    Return Me._wrappedCollection.HasKeys
                End SyncLock
            End Function

            ''' <summary>
            ''' A missing name does nothing; otherwise the key's and value's 2-bytes-per-character
            ''' cost is taken off the running size.
            ''' </summary>
            Public Overrides Sub Remove(ByVal name As String)
                If name Is Nothing Then
                    Throw New ArgumentNullException
                End If

                SyncLock Me._root
                    Dim value As String = Me._wrappedCollection.Get(name)

                    If value IsNot Nothing Then
                        Me._wrappedCollection.Remove(name)
                        Me._currentDataSize = Me._currentDataSize - (name.Length * 2)
                        Me._currentDataSize = Me._currentDataSize - (value.Length * 2)
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Same add-or-replace path as the string Item setter, but for string values.
            ''' </summary>
            Public Overrides Sub [Set](ByVal name As String, ByVal value As String)
                If name Is Nothing OrElse value Is Nothing Then
                    Throw New ArgumentNullException
                End If

                SyncLock Me._root
                    Me.ResolveAddOrReplace(name, value)
                End SyncLock
            End Sub

        End Class

#End Region

    End Class

#End Region

End Namespace
