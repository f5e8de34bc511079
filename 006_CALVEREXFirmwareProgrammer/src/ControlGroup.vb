Imports System.Collections.Generic
Imports System.ComponentModel

''' <summary>
''' Used to include a bunch of controls together. 
''' You can then enable/disable the group easily
''' </summary>
<Serializable()> _
Public Class ControlGroup
    Inherits Control
    ''' <summary>
    ''' The list starts empty, so only the fields are set here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _controls = New List(Of Control)
        _enabled = True
        _visible = True
    End Sub

    Public Sub New(ByVal group As Control())
        MyBase.New()
        ' The array is copied into a new list, and every member is then enabled and made visible.
        _controls = New List(Of Control)(group)
        SetEnabled(True)
        SetVisible(True)
    End Sub
    ''' <summary>
    ''' Controls in the group
    ''' </summary>
    ''' <remarks>Only one group can be created. The idea was to make all components as a group so that they
    ''' can be collectively enabled or disabled</remarks>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property _
        controls() As List(Of Control)
        Get
            Return _controls
        End Get
        Set(ByVal value As List(Of Control))
            _controls = value
        End Set
    End Property
    Private _controls As New List(Of Control)

    ''' <summary>
    ''' Enabled Status of group
    ''' </summary>
    ''' <remarks>We redefine this so that the control can be collectively enabled or disabled</remarks>
    <TypeConverterAttribute(GetType(Boolean)), _
    DefaultValue(True), Browsable(True)> _
    Public Overloads Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            SetEnabled(value)
        End Set
    End Property
    Private _enabled As Boolean
    ''' <summary>
    ''' Only controls in the list at this moment are changed. Controls added later, or a list
    ''' assigned through the controls property, do not get the stored state until it is set again.
    ''' </summary>
    Private Sub SetEnabled(ByVal enable As Boolean)
        For Each c As Control In _controls
            c.Enabled = enable
        Next
        _enabled = enable
    End Sub

    ''' <summary>
    ''' Visiblity Status of group
    ''' </summary>
    ''' <remarks> We redefine this so that the controls can be collectively enabled or disabled</remarks>
    <TypeConverterAttribute(GetType(Boolean)), _
    DefaultValue(True), Browsable(True)> _
    Public Overloads Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal value As Boolean)
            SetVisible(value)
        End Set
    End Property
    Private _visible As Boolean
    Private Sub SetVisible(ByVal visible As Boolean)
        For Each c As Control In _controls
            c.Visible = visible
        Next
        _visible = visible
    End Sub
End Class
