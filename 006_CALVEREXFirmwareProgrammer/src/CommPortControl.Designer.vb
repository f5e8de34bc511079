<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CommPortControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If _comm IsNot Nothing Then
                RemoveHandler _comm.Opened, AddressOf comm_Changed
                RemoveHandler _comm.BaudRateChanged, AddressOf comm_Changed
                RemoveHandler _comm.Closed, AddressOf comm_Changed
            End If

            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Limites: l'utilisation du Windows Form Designer est requise pour modifier cette méthode.
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblBaud = New System.Windows.Forms.Label
        Me.lblPortName = New System.Windows.Forms.Label
        Me.txtPortName = New System.Windows.Forms.TextBox
        Me.cboBaud = New System.Windows.Forms.ComboBox
        Me.btnOpen = New CALVEREX.FirmwareProgrammer.ToggleButton
        Me.SuspendLayout()
        '
        'lblBaud
        '
        Me.lblBaud.AutoSize = True
        Me.lblBaud.Location = New System.Drawing.Point(1, 29)
        Me.lblBaud.Name = "lblBaud"
        Me.lblBaud.Size = New System.Drawing.Size(32, 13)
        Me.lblBaud.TabIndex = 0
        Me.lblBaud.Text = "Baud"
        '
        'lblPortName
        '
        Me.lblPortName.AutoSize = True
        Me.lblPortName.Location = New System.Drawing.Point(1, 3)
        Me.lblPortName.Name = "lblPortName"
        Me.lblPortName.Size = New System.Drawing.Size(26, 13)
        Me.lblPortName.TabIndex = 1
        Me.lblPortName.Text = "Port"
        '
        'txtPortName
        '
        Me.txtPortName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPortName.Enabled = False
        Me.txtPortName.Location = New System.Drawing.Point(52, 0)
        Me.txtPortName.Name = "txtPortName"
        Me.txtPortName.Size = New System.Drawing.Size(100, 20)
        Me.txtPortName.TabIndex = 4
        '
        'cboBaud
        '
        Me.cboBaud.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBaud.FormattingEnabled = True
        Me.cboBaud.Location = New System.Drawing.Point(52, 26)
        Me.cboBaud.Name = "cboBaud"
        Me.cboBaud.Size = New System.Drawing.Size(99, 21)
        Me.cboBaud.TabIndex = 8
        '
        'btnOpen
        '
        Me.btnOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpen.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnOpen.Checked = True
        Me.btnOpen.CheckedText = "Opened"
        Me.btnOpen.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btnOpen.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.btnOpen.Location = New System.Drawing.Point(82, 52)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(70, 23)
        Me.btnOpen.TabIndex = 7
        Me.btnOpen.Text = "Unknown"
        Me.btnOpen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnOpen.UncheckedText = "Open"
        Me.btnOpen.UseVisualStyleBackColor = False
        '
        'CommPortControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cboBaud)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.txtPortName)
        Me.Controls.Add(Me.lblPortName)
        Me.Controls.Add(Me.lblBaud)
        Me.Name = "CommPortControl"
        Me.Size = New System.Drawing.Size(154, 77)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblBaud As System.Windows.Forms.Label
    Friend WithEvents lblPortName As System.Windows.Forms.Label
    Friend WithEvents txtPortName As System.Windows.Forms.TextBox
    Friend WithEvents btnOpen As CALVEREX.FirmwareProgrammer.ToggleButton
    Friend WithEvents cboBaud As System.Windows.Forms.ComboBox

End Class
