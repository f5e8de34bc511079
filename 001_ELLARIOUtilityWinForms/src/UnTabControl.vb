Imports System.Windows.Forms

<System.ComponentModel.ToolboxItem(True), _
    System.ComponentModel.DisplayName("UnTabControl"), _
    System.ComponentModel.Description("Supports multiple pages similar to a tab control, " & _
    "except the tabs header can be hidden. When hidden, use the SelectedTab property " & _
    "in the property inspector to switch between pages.")> _
Public Class UnTabControl
    Inherits TabControl

#Region "Delegates"
    ''' <summary>
    ''' Multiline value saved when the headers are hidden and put back when they are shown again. It
    ''' starts False.
    ''' </summary>
    Private oldMultiLine As Boolean
#End Region

#Region "Instance Members"
    Private m_ShowTabHeaders As Boolean = False
    ' True while the hidden headers hold Multiline forced to True.
    Private m_MultiLineForced As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets a value indicating whether the tab headers should be drawn
    ''' </summary>
    <System.ComponentModel.Description( _
       "Gets or sets a value indicating whether the tab headers should be drawn"), _
   System.ComponentModel.DefaultValue(False)> _
    Public Property ShowTabHeaders() As Boolean
        Get
            Return m_ShowTabHeaders
        End Get
        Set(ByVal value As Boolean)
            m_ShowTabHeaders = value
            If value Then
                'hack: set multiline =true then false to ensure header row is redrawn
                Multiline = Not oldMultiLine
                ' The last assignment wins, so Multiline ends at the saved value. The first
                ' assignment only forces the change.
                Multiline = oldMultiLine
                m_MultiLineForced = False
            Else
                'store the current multiline setting
                If Not m_MultiLineForced Then oldMultiLine = Multiline
                m_MultiLineForced = True
                'set multiline =true then false to ensure header row is redrawn
                Multiline = False
                ' While the headers are hidden, Multiline stays True.
                Multiline = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base SelectedTab only to make it Browsable, so pages can be switched in the
    ''' property inspector while the headers are hidden.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    Public Overloads Property SelectedTab() As TabPage
        Get
            Return MyBase.SelectedTab
        End Get
        Set(ByVal value As TabPage)
            MyBase.SelectedTab = value
        End Set
    End Property

    ''' <summary>
    ''' With the headers hidden, the pages fill the whole control, as WndProc makes them on Windows.
    ''' Mono's TabControl never sends TCM_ADJUSTRECT.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayRectangle() As Rectangle
        Get
            If ShowTabHeaders Then Return MyBase.DisplayRectangle
            Return ClientRectangle
        End Get
    End Property

#End Region

#Region "WndProc"
    ''' <summary>
    ''' If ShowTabHeaders=False, handles the TCM_ADJUSTRECT message itself
    ''' (returning 1), so that no room is kept for the tab headers;
    ''' otherwise the message is processed in the usual way
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const TCM_ADJUSTRECT As Integer = &H1328
        ' The message is answered here and the base handler is skipped, so the display area is not
        ' shrunk for the header row. Every other message goes to the base.
        If Me.ShowTabHeaders = False AndAlso m.Msg = TCM_ADJUSTRECT Then
            m.Result = New System.IntPtr(1)
            Return
        End If

        MyBase.WndProc(m)
    End Sub

#End Region

End Class
