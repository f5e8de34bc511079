<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataGridViewTargetView
    Inherits CALVEREX.FirmwareProgrammer.Views.ToolWindow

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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataGridViewTargetView))
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.txt = New System.Windows.Forms.TextBox()
        Me.bnd = New System.Windows.Forms.BindingSource(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.WinFormsToolBar1 = New System.Windows.Forms.ToolStrip()
        Me.mnuEmail = New System.Windows.Forms.ToolStripButton()
        Me.mnuExport = New System.Windows.Forms.ToolStripButton()
        Me.mnuLevelFilters = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuLevelFilter_Fatal = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevelFilter_Error = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevelFilter_Warn = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevelFilter_Info = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevelFilter_Debug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevelFilter_Trace = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bnd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.WinFormsToolBar1.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv.DefaultCellStyle = DataGridViewCellStyle4
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(0, 0)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(375, 109)
        Me.dgv.TabIndex = 0
        '
        'txt
        '
        Me.txt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txt.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt.Location = New System.Drawing.Point(0, 0)
        Me.txt.Multiline = True
        Me.txt.Name = "txt"
        Me.txt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txt.Size = New System.Drawing.Size(375, 108)
        Me.txt.TabIndex = 1
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgv)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.txt)
        Me.SplitContainer1.Size = New System.Drawing.Size(375, 221)
        Me.SplitContainer1.SplitterDistance = 109
        Me.SplitContainer1.TabIndex = 2
        '
        'WinFormsToolBar1
        '
        Me.WinFormsToolBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.WinFormsToolBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEmail, Me.mnuExport, Me.mnuLevelFilters})
        Me.WinFormsToolBar1.Location = New System.Drawing.Point(3, 0)
        Me.WinFormsToolBar1.Name = "WinFormsToolBar1"
        Me.WinFormsToolBar1.Size = New System.Drawing.Size(166, 25)
        Me.WinFormsToolBar1.TabIndex = 1
        Me.WinFormsToolBar1.Text = "WinFormsToolBar1"
        '
        'mnuEmail
        '
        Me.mnuEmail.Image = Global.CALVEREX.FirmwareProgrammer.My.Resources.Resources.tbrEmail_16
        Me.mnuEmail.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuEmail.Name = "mnuEmail"
        Me.mnuEmail.Size = New System.Drawing.Size(51, 22)
        Me.mnuEmail.Text = "Email"
        '
        'mnuExport
        '
        Me.mnuExport.Image = Global.CALVEREX.FirmwareProgrammer.My.Resources.Resources.tbrExport_16
        Me.mnuExport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuExport.Name = "mnuExport"
        Me.mnuExport.Size = New System.Drawing.Size(59, 22)
        Me.mnuExport.Text = "Export"
        '
        'mnuLevelFilters
        '
        Me.mnuLevelFilters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLevelFilters.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLevelFilter_Fatal, Me.mnuLevelFilter_Error, Me.mnuLevelFilter_Warn, Me.mnuLevelFilter_Info, Me.mnuLevelFilter_Debug, Me.mnuLevelFilter_Trace})
        Me.mnuLevelFilters.Image = CType(resources.GetObject("mnuLevelFilters.Image"), System.Drawing.Image)
        Me.mnuLevelFilters.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuLevelFilters.Name = "mnuLevelFilters"
        Me.mnuLevelFilters.Size = New System.Drawing.Size(44, 22)
        Me.mnuLevelFilters.Text = "Filter"
        '
        'mnuLevelFilter_Fatal
        '
        Me.mnuLevelFilter_Fatal.Checked = True
        Me.mnuLevelFilter_Fatal.CheckOnClick = True
        Me.mnuLevelFilter_Fatal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLevelFilter_Fatal.Name = "mnuLevelFilter_Fatal"
        Me.mnuLevelFilter_Fatal.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Fatal.Text = "Fatal"
        '
        'mnuLevelFilter_Error
        '
        Me.mnuLevelFilter_Error.Checked = True
        Me.mnuLevelFilter_Error.CheckOnClick = True
        Me.mnuLevelFilter_Error.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLevelFilter_Error.Name = "mnuLevelFilter_Error"
        Me.mnuLevelFilter_Error.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Error.Text = "Error"
        '
        'mnuLevelFilter_Warn
        '
        Me.mnuLevelFilter_Warn.Checked = True
        Me.mnuLevelFilter_Warn.CheckOnClick = True
        Me.mnuLevelFilter_Warn.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLevelFilter_Warn.Name = "mnuLevelFilter_Warn"
        Me.mnuLevelFilter_Warn.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Warn.Text = "Warn"
        '
        'mnuLevelFilter_Info
        '
        Me.mnuLevelFilter_Info.Checked = True
        Me.mnuLevelFilter_Info.CheckOnClick = True
        Me.mnuLevelFilter_Info.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLevelFilter_Info.Name = "mnuLevelFilter_Info"
        Me.mnuLevelFilter_Info.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Info.Text = "Info"
        '
        'mnuLevelFilter_Debug
        '
        Me.mnuLevelFilter_Debug.CheckOnClick = True
        Me.mnuLevelFilter_Debug.Name = "mnuLevelFilter_Debug"
        Me.mnuLevelFilter_Debug.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Debug.Text = "Debug"
        '
        'mnuLevelFilter_Trace
        '
        Me.mnuLevelFilter_Trace.CheckOnClick = True
        Me.mnuLevelFilter_Trace.Name = "mnuLevelFilter_Trace"
        Me.mnuLevelFilter_Trace.Size = New System.Drawing.Size(116, 22)
        Me.mnuLevelFilter_Trace.Text = "Trace"
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.AutoScroll = True
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(375, 221)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(375, 246)
        Me.ToolStripContainer1.TabIndex = 3
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.WinFormsToolBar1)
        '
        'DataGridViewTargetView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(375, 246)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Name = "DataGridViewTargetView"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bnd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.WinFormsToolBar1.ResumeLayout(False)
        Me.WinFormsToolBar1.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents txt As System.Windows.Forms.TextBox
    Friend WithEvents bnd As System.Windows.Forms.BindingSource
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents WinFormsToolBar1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents mnuLevelFilters As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents mnuLevelFilter_Fatal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLevelFilter_Error As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLevelFilter_Warn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLevelFilter_Info As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLevelFilter_Debug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLevelFilter_Trace As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExport As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuEmail As System.Windows.Forms.ToolStripButton
End Class
