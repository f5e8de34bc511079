Imports System.Configuration
Imports System.Drawing

Namespace Settings
''' <summary>
''' Configuration section that stores the size and place of each form by name.
''' </summary>
Public Class FormSettingsSection
    Inherits ConfigurationSection

    ''' <summary>
    ''' The string given to the attribute and the key used in the getter must be the same, because
    ''' the base class stores the collection under that name.
    ''' </summary>
    <ConfigurationProperty("FormSettings", IsDefaultCollection:=False)> _
    Public ReadOnly Property FormSettings() As FormSettingsElementCollection
        Get
            Return CType(Me("FormSettings"), FormSettingsElementCollection)
        End Get
    End Property
End Class

Public Class FormSettingsElementCollection
    Inherits ConfigurationElementCollection

    ''' <summary>
    ''' The configuration system calls this to get an empty element for each entry it reads;
    ''' GetElementKey then keys that element by its Name.
    ''' </summary>
    Protected Overrides Function CreateNewElement() As ConfigurationElement
        Return New FormSettingsElement
    End Function

    Protected Overrides Function GetElementKey(ByVal element As ConfigurationElement) As Object
        Return CType(element, FormSettingsElement).Name
    End Function

    ''' <summary>
    ''' The element of the named form, or Nothing when there is none.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal name As String) As FormSettingsElement
        Get
            Return CType(BaseGet(name), FormSettingsElement)
        End Get
    End Property

    ''' <summary>
    ''' BaseAdd keys the element through GetElementKey, so Name must be set before the element is
    ''' added, and Item finds it later only by that same name.
    ''' </summary>
    Public Sub Add(ByVal element As FormSettingsElement)
        BaseAdd(element)
    End Sub
End Class

Public Class FormSettingsElement
    Inherits ConfigurationElement

    ''' <summary>
    ''' As the required key, every stored form entry needs a name attribute; the other two
    ''' properties are optional.
    ''' </summary>
    <ConfigurationProperty("name", IsKey:=True, IsRequired:=True)> _
    Public Property Name() As String
        Get
            Return CStr(Me("name"))
        End Get
        Set(ByVal value As String)
            Me("name") = value
        End Set
    End Property

    ''' <summary>
    ''' Size and location are cast straight from the property bag, so the stored text must convert
    ''' to a Size or Point for these getters to work.
    ''' </summary>
    <ConfigurationProperty("size")> _
    Public Property Size() As Size
        Get
            Return CType(Me("size"), Size)
        End Get
        Set(ByVal value As Size)
            Me("size") = value
        End Set
    End Property

    <ConfigurationProperty("location")> _
    Public Property Location() As Point
        Get
            Return CType(Me("location"), Point)
        End Get
        Set(ByVal value As Point)
            Me("location") = value
        End Set
    End Property
End Class
End Namespace
