Option Strict On
Option Explicit On

Imports ELLARIO.Utility.Settings


Namespace My

    <Global.System.Serializable(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(ELLARIO.Utility.Settings.ComplexSettingsProvider))> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        Implements ISettingsCloner, IDirtyTracker


#Region "Members"
        Private WithEvents _dirtyTracker As DirtyTracker
        Private _cloner As SettingsCloner
#End Region


#Region "Properties"
        Private Property DirtyTracker() As DirtyTracker
            Get
                Return _dirtyTracker
            End Get
            Set(ByVal value As DirtyTracker)
                If Not _dirtyTracker Is Nothing Then
                    RemoveHandler _dirtyTracker.DirtyChanged, AddressOf Me.OnDirtyChanged
                End If
                _dirtyTracker = value
                If Not _dirtyTracker Is Nothing Then
                    RemoveHandler _dirtyTracker.DirtyChanged, AddressOf Me.OnDirtyChanged
                End If
            End Set
        End Property
#End Region


#Region "Constructors"
        Public Sub New()
            MyBase.New()

            'Read in config file -- this is to ensure the path to this .config file is defined
            GetConfigurationFileMap()

            'Call DirtyTracker constructor; pass settings class so that extension methods will work properly.
            _dirtyTracker = New DirtyTracker(Me)

        End Sub
#End Region


#Region "Upgrades and configuration files"

        Public Sub DoUpgradeIfNeeded() Implements ISettingsCloner.DoUpgradeIfNeeded
            Upgrade()
        End Sub

        Public Overrides Sub Upgrade() Implements ISettingsCloner.Upgrade
            MyBase.Upgrade()
        End Sub

        Public Function GetConfigurationFileMap() As Configuration.ConfigurationFileMap
            Return ComplexSettingsProvider.GetConfigurationFileMap
        End Function

        Private Sub OnCustomClass_PropertyChanged( _
                ByVal sender As Object, _
                ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            OnPropertyChanged(sender, New System.ComponentModel.PropertyChangedEventArgs(e.PropertyName))
        End Sub

#End Region


#Region "Methods - Dirty Tracking & Persistence"

        Public Sub DestroyClone() Implements ISettingsCloner.DestroyClone
            _cloner.DestroyClone()
            _dirtyTracker.IsDirty = False
        End Sub

        Public Sub MakeClone(ByVal exclude() As String) Implements ISettingsCloner.MakeClone
            If _cloner Is Nothing Then
                _cloner = New SettingsCloner(My.Settings.PropertyValues)
            End If
            _cloner.MakeClone(exclude)
        End Sub

        Public Sub RestoreClone() Implements ISettingsCloner.RestoreClone
            _cloner.RestoreClone()
        End Sub

        Public Event DirtyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements IDirtyTracker.DirtyChanged
        Public Property IsDirty() As Boolean Implements IDirtyTracker.IsDirty
            Get
                Return _dirtyTracker.IsDirty
            End Get
            Set(ByVal value As Boolean)
                _dirtyTracker.IsDirty = value
            End Set
        End Property

        Private Sub OnDirtyChanged( _
                ByVal sender As Object, _
                ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
                Handles MyBase.PropertyChanged
            'IsDirty property is defined for this object, which leads down to _dirtyTracker.IsDirty
            Me.IsDirty = True
            RaiseEvent DirtyChanged(sender, e)
        End Sub

#End Region


        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property LastCheckedForUpdate() As Date
            Get
                Return CType(Me("LastCheckedForUpdate"), Date)
            End Get
            Set(ByVal value As Date)
                Me("LastCheckedForUpdate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Monthly"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property CheckForUpdatesFrequency() As ELLARIO.Utility.ApplicationUtility.UpdateFrequency
            Get
                Return CType(Me("CheckForUpdatesFrequency"), ELLARIO.Utility.ApplicationUtility.UpdateFrequency)
            End Get
            Set(ByVal value As ELLARIO.Utility.ApplicationUtility.UpdateFrequency)
                Me("CheckForUpdatesFrequency") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property SiLabsBootloaderLocation() As String
            Get
                Return CType(Me("SiLabsBootloaderLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("SiLabsBootloaderLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AllowProgrammingWithoutErase() As Boolean
            Get
                Return CType(Me("AllowProgrammingWithoutErase"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowProgrammingWithoutErase") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property ShowMemoryMap() As Boolean
            Get
                Return CType(Me("ShowMemoryMap"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ShowMemoryMap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property ToggleConnect() As Boolean
            Get
                Return CType(Me("ToggleConnect"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ToggleConnect") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property DisableUSBWatcher() As Boolean
            Get
                Return CType(Me("DisableUSBWatcher"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("DisableUSBWatcher") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1000"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property PortWatcherInterval() As Integer
            Get
                Return CType(Me("PortWatcherInterval"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("PortWatcherInterval") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AssociatedWithHexFiles() As Boolean
            Get
                Return CType(Me("AssociatedWithHexFiles"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AssociatedWithHexFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property DontAskAssociatedWithHexFiles() As Boolean
            Get
                Return CType(Me("DontAskAssociatedWithHexFiles"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("DontAskAssociatedWithHexFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property PICkit3CmdLocation() As String
            Get
                Return CType(Me("PICkit3CmdLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("PICkit3CmdLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property ICD3CmdLocation() As String
            Get
                Return CType(Me("ICD3CmdLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("ICD3CmdLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property ICD2CmdLocation() As String
            Get
                Return CType(Me("ICD2CmdLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("ICD2CmdLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property PICkit2CmdLocation() As String
            Get
                Return CType(Me("PICkit2CmdLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("PICkit2CmdLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute(""), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property UsbProgLocation() As String
            Get
                Return CType(Me("UsbProgLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("UsbProgLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://engineering.vendor.example:8080/updates/"), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property UpdateRootUrl() As String
            Get
                Return CType(Me("UpdateRootUrl"), String)
            End Get
            Set(ByVal value As String)
                Me("UpdateRootUrl") = value
            End Set
        End Property
    End Class
End Namespace
