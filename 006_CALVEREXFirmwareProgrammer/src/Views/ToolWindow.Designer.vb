Namespace Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ToolWindow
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
      Me.components = New System.ComponentModel.Container()
      Me.option2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      Me.contextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
      Me.option1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      Me.option3ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      Me.contextMenuStrip1.SuspendLayout()
      Me.SuspendLayout()
      '
      'option2ToolStripMenuItem
      '
      Me.option2ToolStripMenuItem.Name = "option2ToolStripMenuItem"
      Me.option2ToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
      Me.option2ToolStripMenuItem.Text = "Option&2"
      '
      'contextMenuStrip1
      '
      Me.contextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.option1ToolStripMenuItem, Me.option2ToolStripMenuItem, Me.option3ToolStripMenuItem})
      Me.contextMenuStrip1.Name = "contextMenuStrip1"
      Me.contextMenuStrip1.Size = New System.Drawing.Size(118, 70)
      '
      'option1ToolStripMenuItem
      '
      Me.option1ToolStripMenuItem.Name = "option1ToolStripMenuItem"
      Me.option1ToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
      Me.option1ToolStripMenuItem.Text = "Option&1"
      '
      'option3ToolStripMenuItem
      '
      Me.option3ToolStripMenuItem.Name = "option3ToolStripMenuItem"
      Me.option3ToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
      Me.option3ToolStripMenuItem.Text = "Option&3"
      '
      'ToolWindow
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(292, 266)
      Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Name = "ToolWindow"
      Me.Text = "ToolWindow"
      Me.contextMenuStrip1.ResumeLayout(False)
      Me.ResumeLayout(False)

   End Sub
	Private WithEvents option2ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents contextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
	Private WithEvents option1ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents option3ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
