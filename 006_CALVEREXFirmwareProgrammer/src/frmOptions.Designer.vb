Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkAllowProgrammingWithoutErase = New System.Windows.Forms.CheckBox()
        Me.lblAdvancedOptions = New System.Windows.Forms.Label()
        Me.lblUpdateFrequency = New System.Windows.Forms.Label()
        Me.cboUpdateFrequency = New System.Windows.Forms.ComboBox()
        Me.btnCheckNow = New System.Windows.Forms.Button()
        Me.lblProgramUpdates = New System.Windows.Forms.Label()
        Me.chkShowMemoryMap = New System.Windows.Forms.CheckBox()
        Me.chkToggleConnect = New System.Windows.Forms.CheckBox()
        Me.chkDisableUSBWatcher = New System.Windows.Forms.CheckBox()
        Me.lblFileAssociation = New System.Windows.Forms.Label()
        Me.btnSetDefaultAssociation = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkCheckAssociationOnStartup = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(224, 231)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(305, 231)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkAllowProgrammingWithoutErase
        '
        Me.chkAllowProgrammingWithoutErase.AutoSize = True
        Me.chkAllowProgrammingWithoutErase.Location = New System.Drawing.Point(33, 136)
        Me.chkAllowProgrammingWithoutErase.Name = "chkAllowProgrammingWithoutErase"
        Me.chkAllowProgrammingWithoutErase.Size = New System.Drawing.Size(244, 17)
        Me.chkAllowProgrammingWithoutErase.TabIndex = 8
        Me.chkAllowProgrammingWithoutErase.Text = "Allow Programming without requiring Erase first"
        Me.chkAllowProgrammingWithoutErase.UseVisualStyleBackColor = True
        '
        'lblAdvancedOptions
        '
        Me.lblAdvancedOptions.AutoSize = True
        Me.lblAdvancedOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdvancedOptions.Location = New System.Drawing.Point(16, 111)
        Me.lblAdvancedOptions.Name = "lblAdvancedOptions"
        Me.lblAdvancedOptions.Size = New System.Drawing.Size(111, 13)
        Me.lblAdvancedOptions.TabIndex = 9
        Me.lblAdvancedOptions.Text = "Advanced Options"
        '
        'lblUpdateFrequency
        '
        Me.lblUpdateFrequency.AutoSize = True
        Me.lblUpdateFrequency.Location = New System.Drawing.Point(30, 33)
        Me.lblUpdateFrequency.Name = "lblUpdateFrequency"
        Me.lblUpdateFrequency.Size = New System.Drawing.Size(170, 13)
        Me.lblUpdateFrequency.TabIndex = 11
        Me.lblUpdateFrequency.Text = "Check for updates during startup..."
        '
        'cboUpdateFrequency
        '
        Me.cboUpdateFrequency.FormattingEnabled = True
        Me.cboUpdateFrequency.Location = New System.Drawing.Point(33, 49)
        Me.cboUpdateFrequency.Name = "cboUpdateFrequency"
        Me.cboUpdateFrequency.Size = New System.Drawing.Size(167, 21)
        Me.cboUpdateFrequency.TabIndex = 10
        '
        'btnCheckNow
        '
        Me.btnCheckNow.Location = New System.Drawing.Point(33, 76)
        Me.btnCheckNow.Name = "btnCheckNow"
        Me.btnCheckNow.Size = New System.Drawing.Size(167, 23)
        Me.btnCheckNow.TabIndex = 12
        Me.btnCheckNow.Text = "Check Now"
        Me.btnCheckNow.UseVisualStyleBackColor = True
        '
        'lblProgramUpdates
        '
        Me.lblProgramUpdates.AutoSize = True
        Me.lblProgramUpdates.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgramUpdates.Location = New System.Drawing.Point(16, 11)
        Me.lblProgramUpdates.Name = "lblProgramUpdates"
        Me.lblProgramUpdates.Size = New System.Drawing.Size(104, 13)
        Me.lblProgramUpdates.TabIndex = 13
        Me.lblProgramUpdates.Text = "Program Updates"
        '
        'chkShowMemoryMap
        '
        Me.chkShowMemoryMap.AutoSize = True
        Me.chkShowMemoryMap.Location = New System.Drawing.Point(33, 159)
        Me.chkShowMemoryMap.Name = "chkShowMemoryMap"
        Me.chkShowMemoryMap.Size = New System.Drawing.Size(284, 17)
        Me.chkShowMemoryMap.TabIndex = 14
        Me.chkShowMemoryMap.Text = "Show the memory map of the target when loading a file"
        Me.chkShowMemoryMap.UseVisualStyleBackColor = True
        '
        'chkToggleConnect
        '
        Me.chkToggleConnect.AutoSize = True
        Me.chkToggleConnect.Location = New System.Drawing.Point(33, 182)
        Me.chkToggleConnect.Name = "chkToggleConnect"
        Me.chkToggleConnect.Size = New System.Drawing.Size(277, 17)
        Me.chkToggleConnect.TabIndex = 15
        Me.chkToggleConnect.Text = "Connect button toggles comm port open/closed state"
        Me.chkToggleConnect.UseVisualStyleBackColor = True
        '
        'chkDisableUSBWatcher
        '
        Me.chkDisableUSBWatcher.AutoSize = True
        Me.chkDisableUSBWatcher.Location = New System.Drawing.Point(33, 205)
        Me.chkDisableUSBWatcher.Name = "chkDisableUSBWatcher"
        Me.chkDisableUSBWatcher.Size = New System.Drawing.Size(153, 17)
        Me.chkDisableUSBWatcher.TabIndex = 15
        Me.chkDisableUSBWatcher.Text = "Disable USB port watching"
        Me.chkDisableUSBWatcher.UseVisualStyleBackColor = True
        '
        'lblFileAssociation
        '
        Me.lblFileAssociation.AutoSize = True
        Me.lblFileAssociation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileAssociation.Location = New System.Drawing.Point(221, 11)
        Me.lblFileAssociation.Name = "lblFileAssociation"
        Me.lblFileAssociation.Size = New System.Drawing.Size(96, 13)
        Me.lblFileAssociation.TabIndex = 13
        Me.lblFileAssociation.Text = "File Association"
        '
        'btnSetDefaultAssociation
        '
        Me.btnSetDefaultAssociation.Location = New System.Drawing.Point(237, 76)
        Me.btnSetDefaultAssociation.Name = "btnSetDefaultAssociation"
        Me.btnSetDefaultAssociation.Size = New System.Drawing.Size(143, 23)
        Me.btnSetDefaultAssociation.TabIndex = 12
        Me.btnSetDefaultAssociation.Text = "Make Default"
        Me.btnSetDefaultAssociation.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(234, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(146, 40)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "If you want to open .hex files by double clicking, set this program as the defaul" & _
            "t."
        '
        'chkCheckAssociationOnStartup
        '
        Me.chkCheckAssociationOnStartup.AutoSize = True
        Me.chkCheckAssociationOnStartup.Location = New System.Drawing.Point(237, 105)
        Me.chkCheckAssociationOnStartup.Name = "chkCheckAssociationOnStartup"
        Me.chkCheckAssociationOnStartup.Size = New System.Drawing.Size(155, 17)
        Me.chkCheckAssociationOnStartup.TabIndex = 8
        Me.chkCheckAssociationOnStartup.Text = "Check when program starts"
        Me.chkCheckAssociationOnStartup.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 266)
        Me.Controls.Add(Me.chkDisableUSBWatcher)
        Me.Controls.Add(Me.chkToggleConnect)
        Me.Controls.Add(Me.chkShowMemoryMap)
        Me.Controls.Add(Me.lblFileAssociation)
        Me.Controls.Add(Me.lblProgramUpdates)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblUpdateFrequency)
        Me.Controls.Add(Me.cboUpdateFrequency)
        Me.Controls.Add(Me.btnSetDefaultAssociation)
        Me.Controls.Add(Me.btnCheckNow)
        Me.Controls.Add(Me.lblAdvancedOptions)
        Me.Controls.Add(Me.chkCheckAssociationOnStartup)
        Me.Controls.Add(Me.chkAllowProgrammingWithoutErase)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkAllowProgrammingWithoutErase As System.Windows.Forms.CheckBox
    Friend WithEvents lblAdvancedOptions As System.Windows.Forms.Label
    Private WithEvents lblUpdateFrequency As System.Windows.Forms.Label
    Private WithEvents cboUpdateFrequency As System.Windows.Forms.ComboBox
    Private WithEvents btnCheckNow As System.Windows.Forms.Button
    Friend WithEvents lblProgramUpdates As System.Windows.Forms.Label
    Friend WithEvents chkShowMemoryMap As System.Windows.Forms.CheckBox
    Friend WithEvents chkToggleConnect As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisableUSBWatcher As System.Windows.Forms.CheckBox
    Friend WithEvents lblFileAssociation As System.Windows.Forms.Label
    Private WithEvents btnSetDefaultAssociation As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkCheckAssociationOnStartup As System.Windows.Forms.CheckBox

#End Region

End Class
