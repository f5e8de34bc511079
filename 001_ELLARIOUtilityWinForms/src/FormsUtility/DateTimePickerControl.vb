Imports System.Windows.Forms.Design

Namespace FormsUtility
''' <summary>
''' Represents a user control that can be dropped down inside of 
''' PropertyGrid in order to give the PropertyGrid a more sophisticated editing
''' experience for a Date property
''' </summary>
Public Class DateTimePickerControl
    ''' <summary>
    ''' Reference to edit value
    ''' </summary>
    Private _editorService As IWindowsFormsEditorService = Nothing

    ''' <summary>
    ''' Stays False if the drop-down closes any other way, such as clicking outside it.
    ''' </summary>
    Private _accepted As Boolean

    ''' <summary>
    ''' True if editing was accepted
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Accepted() As Boolean
        Get
            Return _accepted
        End Get
    End Property
    Private _value As DateTime

    ''' <summary>
    ''' Gets/sets the Date value that's 
    ''' being edited
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Value() As DateTime
        Get
            Return _value
        End Get

        Set(value As DateTime)

            _value = value

            dtp.Value = value

        End Set
    End Property

    ''' <summary>
    ''' Constructs a new instance.
    ''' </summary>
    ''' <param name="editorService">Reference to edit service</param>
    ''' <param name="initialValue">Value to begin editing</param>
    ''' <remarks></remarks>
    Public Sub New(editorService As IWindowsFormsEditorService, _
                   initialValue As DateTime)
        InitializeComponent()

        Me._editorService = editorService

        Try
            ' The picker throws for dates outside its MinDate..MaxDate range, such as year 1, so
            ' the current time is used instead. _value is filled by dtp_ValueChanged, not here.
            dtp.Value = initialValue
        Catch ex As Exception
            dtp.Value = Now
        End Try


    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click

        _accepted = True
        _editorService.CloseDropDown()

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click

        _accepted = False
        _editorService.CloseDropDown()

    End Sub

    Private Sub cal_DateSelected(sender As System.Object, e As System.Windows.Forms.DateRangeEventArgs) Handles cal.DateSelected
        ' SelectionStart carries no time of day, so the time already shown in the picker is
        ' kept and only the date is replaced.
        dtp.Value = cal.SelectionStart.Date + dtp.Value.TimeOfDay
    End Sub


    Private Sub dtp_ValueChanged(sender As System.Object, e As System.EventArgs) Handles dtp.ValueChanged

        cal.SelectionStart = dtp.Value.Date

        ' Value follows every edit, even cancelled ones, so callers must check Accepted.
        _value = dtp.Value

    End Sub


    ''' <summary>
    ''' Allows cancelation/acceptance of editing with ESC/ENTER keys
    ''' </summary>
    ''' <param name="m"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function ProcessCmdKey(ByRef m As System.Windows.Forms.Message, key As System.Windows.Forms.Keys) As Boolean

        Select Case key

            Case Keys.Enter
                _accepted = True
                _editorService.CloseDropDown()

            Case Keys.Escape
                _accepted = False
                _editorService.CloseDropDown()

        End Select

        ' The key is still passed to the base class after the drop-down is closed.
        Return MyBase.ProcessCmdKey(m, key)
    End Function

End Class
End Namespace
