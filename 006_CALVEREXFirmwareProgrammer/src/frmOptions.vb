#Region "Imports statements"
Imports System.Windows.Forms
Imports ELLARIO.Utility
Imports ELLARIO.Utility.Settings
Imports ELLARIO.Utility.WinForms
#End Region

''' <summary>
''' The form for displaying and updating program options.
''' </summary>
Partial Public Class frmOptions
#Region "Member variables"
    ''' <summary>
    ''' Shared, so every frmOptions instance edits, clones and restores the same settings object.
    ''' </summary>
    Private Shared ReadOnly _settings As My.MySettings = My.MySettings.Default
    ''' <summary>
    ''' Changes to these settings are ignored by Settings_DirtyChanged, so they never enable or
    ''' disable the OK button.
    ''' </summary>
    Private _clonedSettingsExceptions() As String = New String() {"LastCheckedForUpdate"}
    Private _loaded As Boolean = False
    Private _isAssociated As Boolean
#End Region
#Region "Construction"
    ''' <summary>
    ''' Class constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required for the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Shows the form (non-modally).
    ''' </summary>
    Public Overloads Sub Show()
        Initialize()
        MyBase.Show()        ' Forwards to base (calls Windows Forms code).
    End Sub
    ''' <summary>
    ''' Shows the form modally.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal parent As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        Initialize()
        Return MyBase.ShowDialog(parent)     ' Forwards to base (calls Windows Forms code).
    End Function
    ''' <summary>
    ''' Shows the form modally.
    ''' </summary>
    Public Overloads Function ShowDialog() As System.Windows.Forms.DialogResult
        Initialize()
        Return MyBase.ShowDialog()       ' Forwards to base (calls Windows Forms code).
    End Function
#End Region
#Region "Form Events"
    ''' <summary>
    ''' Sets the icon of the frmOptions instance.
    ''' </summary>
    Private Sub Form_Options_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bmp As New System.Drawing.Bitmap(My.Resources.tbrOptions_16)
        Dim hIcon As IntPtr = bmp.GetHicon()
        Using tmpIcon As System.Drawing.Icon = System.Drawing.Icon.FromHandle(hIcon)
            Me.Icon = CType(tmpIcon.Clone(), System.Drawing.Icon)
        End Using
        ' Only Windows has user32; elsewhere (Mono) the handle is left to the runtime.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(hIcon)
        bmp.Dispose()
    End Sub
    ''' <summary>
    ''' Destroys a native icon handle.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Initializes the controls on the frmOptions instance.
    ''' </summary>
    Private Sub Initialize()
        Me.SuspendLayout()

        ' The clone is taken before any control writes to the settings, so Cancel can restore the
        ' values as they were on entry.
        _settings.MakeClone(_clonedSettingsExceptions)
        InitializeControls()
        ' Assigning the controls above runs the CheckedChanged handlers, which write the same
        ' values back to the settings and can set IsDirty. Clearing the flag here makes the dialog
        ' start unchanged.
        _settings.IsDirty = False      ' Clear dirty flag.

        ' Attached only after the flag is cleared, so populating the controls never enables OK.
        ' FormClosed detaches it again, since each Show call attaches it once more.
        AddHandler _settings.DirtyChanged, AddressOf Settings_DirtyChanged      ' Do this after the controls are populated.
        _loaded = True
        btnOk.Enabled = _settings.IsDirty       ' Disable OK button unless a setting changes.

        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Initializes the controls on the form.
    ''' </summary>
    Private Sub InitializeControls()
        ' Filling the list selects the current value and raises SelectedValueChanged. _loaded is
        ' still False on first use, so that handler ignores it.
        EnumLib.FillListControl(GetType(ApplicationUtility.UpdateFrequency), cboUpdateFrequency, _settings.CheckForUpdatesFrequency)
        chkDisableUSBWatcher.Checked = _settings.DisableUSBWatcher
        chkAllowProgrammingWithoutErase.Checked = _settings.AllowProgrammingWithoutErase
        chkShowMemoryMap.Checked = _settings.ShowMemoryMap
        chkToggleConnect.Checked = _settings.ToggleConnect
        ' The stored flag has the opposite meaning to the check box.
        chkCheckAssociationOnStartup.Checked = Not _settings.DontAskAssociatedWithHexFiles
        CheckAssociation()
    End Sub
    ''' <summary>
    ''' Handles the FormClosed event for the frmOptions instance.
    ''' </summary>
    Private Sub Form_Options_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The settings object is Shared and outlives this form, so a handler left attached would
        ' keep the closed form alive and update its disposed button.
        RemoveHandler _settings.DirtyChanged, AddressOf Settings_DirtyChanged      ' Do this before clearing the controls.
    End Sub
    ''' <summary>
    ''' Handles the DirtyChanged event for the setting being edited.
    ''' </summary>
    Private Sub Settings_DirtyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim excludedSettings As ICollection(Of String) = New List(Of String)(_clonedSettingsExceptions)
        If excludedSettings.Contains(e.PropertyName) Then
            Return
        End If
        btnOk.Enabled = _settings.IsDirty       ' Enable/disable OK button if setting change enables/disables the OK button.
    End Sub
#End Region
#Region "Program Updates Controls"
    ''' <summary>
    ''' Checks for an updated version immediately.
    ''' </summary>
    Private Sub btnCheckNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckNow.Click
        AutoUpdateChecker.CheckForApplicationUpdatesNow()
    End Sub
    ''' <summary>
    ''' Changes the program update frequency.
    ''' </summary>
    ''' <remarks>
    ''' Enabling/disabling the OK button is handled by the setting object, not here.
    ''' </remarks>
    Private Sub cboUpdateFrequency_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboUpdateFrequency.SelectedValueChanged
        If Not _loaded Then
            Return
        End If
        _settings.CheckForUpdatesFrequency = CType(cboUpdateFrequency.SelectedValue, ApplicationUtility.UpdateFrequency)
    End Sub
#End Region
#Region "Dialog Buttons"
    ''' <summary>
    ''' Saves the changes and closes the dialog.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' Save runs before DestroyClone, so the clone is dropped only after the new values are
        ' stored.
        _settings.Save()
        _settings.DestroyClone()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Discards the changes and closes the dialog.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' If nothing changed there is nothing to restore, so the clone is just dropped.
        ' Association changes are made when the button is clicked and are not undone here.
        If _settings.IsDirty Then
            _settings.RestoreClone()
        Else
            _settings.DestroyClone()
        End If
        Me.Close()
    End Sub
#End Region
#Region "Advanced Options"
    ''' <summary>
    ''' Handles the checked change event for the "Disable USB watching" checkbox.
    ''' </summary>
    Private Sub chkDisableUSBWatcher_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDisableUSBWatcher.CheckedChanged
        _settings.DisableUSBWatcher = chkDisableUSBWatcher.Checked
    End Sub
    ''' <summary>
    ''' Handles the checked change event for the "Allow programming without requiring Erase first" checkbox.
    ''' </summary>
    Private Sub chkAllowProgrammingWithoutErase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAllowProgrammingWithoutErase.CheckedChanged
        _settings.AllowProgrammingWithoutErase = chkAllowProgrammingWithoutErase.Checked
    End Sub
    ''' <summary>
    ''' Handles the checked change event for the "Show memory map of target when loading a file" checkbox.
    ''' </summary>
    Private Sub chkShowMemoryMap_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowMemoryMap.CheckedChanged
        _settings.ShowMemoryMap = chkShowMemoryMap.Checked
    End Sub
    ''' <summary>
    ''' Handles the checked change event for the "Connect button toggles comm port" checkbox.
    ''' </summary>
    Private Sub chkToggleConnect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkToggleConnect.CheckedChanged
        _settings.ToggleConnect = chkToggleConnect.Checked
    End Sub
#End Region
#Region "Associate with .hex files"
    ''' <summary>
    ''' Handles the click event for the set or remove association button.
    ''' </summary>
    Private Sub btnSetDefaultAssociation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetDefaultAssociation.Click
        If _isAssociated Then
            FileAssociations.RemoveFileAssociation()
        Else
            FileAssociations.SetFileAssociation()
        End If
        CheckAssociation()
        ' The association is changed right away and is not a setting, so IsDirty may stay False.
        ' OK is forced on here, but a later DirtyChanged can disable it again.
        btnOk.Enabled = True
    End Sub
    ''' <summary>
    ''' Check if we are associated.
    ''' </summary>
    Private Sub CheckAssociation()
        Try
            _isAssociated = FileAssociations.CheckFileAssociation()
            UpdateAssociationButton()
        Catch ex As Exception
            ' If the association state can't be read, the button is disabled so it can't set or
            ' remove an association from an unknown state.
            btnSetDefaultAssociation.Text = "Unable to verify"
            btnSetDefaultAssociation.Enabled = False
        End Try
    End Sub
    ''' <summary>
    ''' Updates the text of the association button.
    ''' </summary>
    Private Sub UpdateAssociationButton()
        Try
            If _isAssociated Then
                btnSetDefaultAssociation.Text = "Remove Association"
            Else
                btnSetDefaultAssociation.Text = "Make Default"
            End If
        Catch ex As Exception
            MessageBox.Show("The Windows registry setting could not be changed. You may need administrative permissions to change it.")
        End Try
    End Sub
    ''' <summary>
    ''' Handles the change event for the user preference.
    ''' </summary>
    Private Sub chkCheckAssociationOnStartup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCheckAssociationOnStartup.CheckedChanged
        ' Inverted: checked means the association is checked at startup, so the stored "don't ask"
        ' flag is False.
        _settings.DontAskAssociatedWithHexFiles = Not chkCheckAssociationOnStartup.Checked
    End Sub
#End Region
End Class
