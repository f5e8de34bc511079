Namespace Actions
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class AbortRetryIgnoreBox
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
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
        Me.btnAbort = New System.Windows.Forms.Button
        Me.btnRetry = New System.Windows.Forms.Button
        Me.Ignore = New System.Windows.Forms.Button
        Me.chkAll = New System.Windows.Forms.CheckBox
        Me.btnMessage = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnAbort
        '
        Me.btnAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAbort.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.btnAbort.Location = New System.Drawing.Point(12, 81)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(75, 23)
        Me.btnAbort.TabIndex = 0
        Me.btnAbort.Text = "&Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'btnRetry
        '
        Me.btnRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRetry.DialogResult = System.Windows.Forms.DialogResult.Retry
        Me.btnRetry.Location = New System.Drawing.Point(93, 81)
        Me.btnRetry.Name = "btnRetry"
        Me.btnRetry.Size = New System.Drawing.Size(75, 23)
        Me.btnRetry.TabIndex = 1
        Me.btnRetry.Text = "&Retry"
        Me.btnRetry.UseVisualStyleBackColor = True
        '
        'Ignore
        '
        Me.Ignore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Ignore.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.Ignore.Location = New System.Drawing.Point(174, 81)
        Me.Ignore.Name = "Ignore"
        Me.Ignore.Size = New System.Drawing.Size(75, 23)
        Me.Ignore.TabIndex = 2
        Me.Ignore.Text = "&Ignore"
        Me.Ignore.UseVisualStyleBackColor = True
        '
        'chkAll
        '
        Me.chkAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkAll.AutoSize = True
        Me.chkAll.Location = New System.Drawing.Point(12, 58)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(193, 17)
        Me.chkAll.TabIndex = 3
        Me.chkAll.Text = "Do this for all operations in progress"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'btnMessage
        '
        Me.btnMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMessage.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.btnMessage.FlatAppearance.BorderSize = 0
        Me.btnMessage.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.btnMessage.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.btnMessage.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMessage.Location = New System.Drawing.Point(12, 12)
        Me.btnMessage.Name = "btnMessage"
        Me.btnMessage.Size = New System.Drawing.Size(268, 40)
        Me.btnMessage.TabIndex = 6
        Me.btnMessage.Text = "Message"
        Me.btnMessage.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnMessage.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnMessage.UseVisualStyleBackColor = True
        '
        'AbortRetryIgnoreBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 116)
        Me.Controls.Add(Me.btnMessage)
        Me.Controls.Add(Me.chkAll)
        Me.Controls.Add(Me.Ignore)
        Me.Controls.Add(Me.btnRetry)
        Me.Controls.Add(Me.btnAbort)
        Me.MinimumSize = New System.Drawing.Size(300, 150)
        Me.Name = "AbortRetryIgnoreBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Abort, Retry, or Ignore?"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents btnRetry As System.Windows.Forms.Button
    Friend WithEvents Ignore As System.Windows.Forms.Button
    Friend WithEvents chkAll As System.Windows.Forms.CheckBox
    Friend WithEvents btnMessage As System.Windows.Forms.Button
End Class
End Namespace
