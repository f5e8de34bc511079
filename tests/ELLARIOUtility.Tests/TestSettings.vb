Imports System.Configuration
Imports ELLARIO.Utility.Settings

''' <summary>
''' Settings classes as a program declares them, one for each provider.
''' </summary>
<SettingsProvider(GetType(SimpleSettingsProvider))>
Public Class SimpleTestSettings
    Inherits ApplicationSettingsBase

    ''' <summary>
    ''' The text "none" is what Greeting returns until another value is stored.
    ''' </summary>
    <UserScopedSetting(), DefaultSettingValue("none")>
    Public Property Greeting As String
        Get
            Return CStr(Me("Greeting"))
        End Get
        Set(value As String)
            Me("Greeting") = value
        End Set
    End Property

    ''' <summary>
    ''' The text "0" is converted to Integer for the default of Count.
    ''' </summary>
    <UserScopedSetting(), DefaultSettingValue("0")>
    Public Property Count As Integer
        Get
            ' CInt converts the stored setting object back to Integer.
            Return CInt(Me("Count"))
        End Get
        Set(value As Integer)
            Me("Count") = value
        End Set
    End Property
End Class

''' <summary>
''' Declares the same Greeting setting as SimpleTestSettings but stores it through
''' ComplexSettingsProvider, so one property shape tests both providers.
''' </summary>
<SettingsProvider(GetType(ComplexSettingsProvider))>
Public Class ComplexTestSettings
    Inherits ApplicationSettingsBase

    <UserScopedSetting(), DefaultSettingValue("none")>
    Public Property Greeting As String
        Get
            Return CStr(Me("Greeting"))
        End Get
        Set(value As String)
            Me("Greeting") = value
        End Set
    End Property
End Class
