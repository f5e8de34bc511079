Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrOutput = New System.Windows.Forms.ToolStrip
        Me.tbrClear = New System.Windows.Forms.ToolStripButton
        Me.CopyToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.tbrWordwrap = New System.Windows.Forms.ToolStripButton
        Me.tbrEcho = New System.Windows.Forms.ToolStripDropDownButton
        Me.tbrEcho_ReceiveSelective = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrEcho_ReceiveAll = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrEcho_ReceiveNone = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.tbrEcho_Transmit = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.tbrEcho_BootloaderCommands = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrHelp = New System.Windows.Forms.ToolStripDropDownButton
        Me.tbrHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrUSBHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEmailLogFile = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.CheckForUpdateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tbrAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton
        Me.btnExportProgramToText = New System.Windows.Forms.ToolStripMenuItem
        Me.btnExportBootloaderToText = New System.Windows.Forms.ToolStripMenuItem
        Me.btnOptions = New System.Windows.Forms.ToolStripButton
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog
        Me.tmrEscapeKey = New System.Windows.Forms.Timer(Me.components)
        Me.hlp = New System.Windows.Forms.HelpProvider
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog
        Me.wProgramming = New System.ComponentModel.BackgroundWorker
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer
        Me.pnlOutput = New System.Windows.Forms.Panel
        Me.rtbOutput = New System.Windows.Forms.RichTextBox
        Me.pnlControls = New System.Windows.Forms.Panel
        Me.tabPages = New System.Windows.Forms.TabControl
        Me.tabProgram = New System.Windows.Forms.TabPage
        Me.btnPortRefresh = New System.Windows.Forms.Button
        Me.lblProgrammingPort = New System.Windows.Forms.Label
        Me.cboPort = New System.Windows.Forms.ComboBox
        Me.lblPressESC = New System.Windows.Forms.Label
        Me.pbar = New System.Windows.Forms.ProgressBar
        Me.lblProgrammingFile = New System.Windows.Forms.Label
        Me.btnOpenFile = New System.Windows.Forms.Button
        Me.lblStart = New System.Windows.Forms.Label
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.btnAuto = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.chkLoadFile = New System.Windows.Forms.CheckBox
        Me.chkStart = New System.Windows.Forms.CheckBox
        Me.btnLoadFile = New System.Windows.Forms.Button
        Me.btnRead = New System.Windows.Forms.Button
        Me.lblLoadFile = New System.Windows.Forms.Label
        Me.chkConnect = New System.Windows.Forms.CheckBox
        Me.lblSkip = New System.Windows.Forms.Label
        Me.btnConnect = New System.Windows.Forms.RadioButton
        Me.chkSkip = New System.Windows.Forms.CheckBox
        Me.lblConnect = New System.Windows.Forms.Label
        Me.lblAuto = New System.Windows.Forms.Label
        Me.lblRead = New System.Windows.Forms.Label
        Me.chkAuto = New System.Windows.Forms.CheckBox
        Me.chkErase = New System.Windows.Forms.CheckBox
        Me.lblCheckCRC = New System.Windows.Forms.Label
        Me.btnErase = New System.Windows.Forms.Button
        Me.chkCheckCRC = New System.Windows.Forms.CheckBox
        Me.lblErase = New System.Windows.Forms.Label
        Me.btnCheckCRC = New System.Windows.Forms.Button
        Me.chkProgram = New System.Windows.Forms.CheckBox
        Me.btnProgram = New System.Windows.Forms.Button
        Me.lblVerify = New System.Windows.Forms.Label
        Me.lblProgram = New System.Windows.Forms.Label
        Me.btnVerify = New System.Windows.Forms.Button
        Me.chkVerify = New System.Windows.Forms.CheckBox
        Me.tabBootloader = New System.Windows.Forms.TabPage
        Me.lnkBLDownloadUtility = New System.Windows.Forms.LinkLabel
        Me.lblBLMerge = New System.Windows.Forms.Label
        Me.lblBLProgram = New System.Windows.Forms.Label
        Me.btnBLMerge = New System.Windows.Forms.Button
        Me.btnBLProgram = New System.Windows.Forms.Button
        Me.txtBLPath = New System.Windows.Forms.TextBox
        Me.lblBLPath = New System.Windows.Forms.Label
        Me.btnOpenBootloaderUtility = New System.Windows.Forms.Button
        Me.txtBootloaderFile = New System.Windows.Forms.TextBox
        Me.lblBootloaderFile = New System.Windows.Forms.Label
        Me.btnOpenBootloaderFile = New System.Windows.Forms.Button
        Me.tabTerminal = New System.Windows.Forms.TabPage
        Me.tabPic = New System.Windows.Forms.TabPage
        Me.hlpUSB = New System.Windows.Forms.HelpProvider
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolStripContainer2 = New System.Windows.Forms.ToolStripContainer
        Me.pnlCapturing = New System.Windows.Forms.Panel
        Me.lblTerminalFileLog = New System.Windows.Forms.Label
        Me.btnTerminalCaptureDelete = New System.Windows.Forms.Button
        Me.btnTerminalEmailCaptureFile = New System.Windows.Forms.Button
        Me.txtTerminalFileCaptureFilename = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnTerminalFileCaptureBrowse = New System.Windows.Forms.Button
        Me.rdoTerminalFileCaptureOff = New System.Windows.Forms.RadioButton
        Me.rdoTerminalFileCaptureOn = New System.Windows.Forms.RadioButton
        Me.linkHelpTerminalMode = New System.Windows.Forms.LinkLabel
        Me.lblKeystrokeCapture = New System.Windows.Forms.Label
        Me.rdoKeyStrokeCaptureOff = New System.Windows.Forms.RadioButton
        Me.rdoKeyStrokeCaptureOn = New System.Windows.Forms.RadioButton
        Me.ctlCommPort = New CALVEREX.FirmwareProgrammer.CommPortControl
        Me.lblKeyStrokeInstruction = New System.Windows.Forms.Label
        Me.ContextMenuStrip1.SuspendLayout()
        Me.tbrOutput.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.pnlOutput.SuspendLayout()
        Me.pnlControls.SuspendLayout()
        Me.tabPages.SuspendLayout()
        Me.tabProgram.SuspendLayout()
        Me.tabBootloader.SuspendLayout()
        Me.tabTerminal.SuspendLayout()
        Me.ToolStripContainer2.ContentPanel.SuspendLayout()
        Me.ToolStripContainer2.SuspendLayout()
        Me.pnlCapturing.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(103, 26)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(102, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'tbrOutput
        '
        Me.tbrOutput.Dock = System.Windows.Forms.DockStyle.None
        Me.tbrOutput.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrClear, Me.CopyToolStripButton, Me.toolStripSeparator2, Me.tbrWordwrap, Me.tbrEcho, Me.tbrHelp, Me.ToolStripDropDownButton1, Me.btnOptions})
        Me.tbrOutput.Location = New System.Drawing.Point(0, 0)
        Me.tbrOutput.Name = "tbrOutput"
        Me.tbrOutput.Size = New System.Drawing.Size(592, 25)
        Me.tbrOutput.Stretch = True
        Me.tbrOutput.TabIndex = 2
        Me.tbrOutput.Text = "ToolStrip1"
        '
        'tbrClear
        '
        Me.tbrClear.Image = CType(resources.GetObject("tbrClear.Image"), System.Drawing.Image)
        Me.tbrClear.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrClear.Name = "tbrClear"
        Me.tbrClear.Size = New System.Drawing.Size(54, 22)
        Me.tbrClear.Text = "Clear"
        '
        'CopyToolStripButton
        '
        Me.CopyToolStripButton.Image = CType(resources.GetObject("CopyToolStripButton.Image"), System.Drawing.Image)
        Me.CopyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripButton.Name = "CopyToolStripButton"
        Me.CopyToolStripButton.Size = New System.Drawing.Size(55, 22)
        Me.CopyToolStripButton.Text = "Copy"
        '
        'toolStripSeparator2
        '
        Me.toolStripSeparator2.Name = "toolStripSeparator2"
        Me.toolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tbrWordwrap
        '
        Me.tbrWordwrap.CheckOnClick = True
        Me.tbrWordwrap.Image = CType(resources.GetObject("tbrWordwrap.Image"), System.Drawing.Image)
        Me.tbrWordwrap.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrWordwrap.Name = "tbrWordwrap"
        Me.tbrWordwrap.Size = New System.Drawing.Size(82, 22)
        Me.tbrWordwrap.Text = "Wordwrap"
        '
        'tbrEcho
        '
        Me.tbrEcho.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrEcho_ReceiveSelective, Me.tbrEcho_ReceiveAll, Me.tbrEcho_ReceiveNone, Me.ToolStripSeparator1, Me.tbrEcho_Transmit, Me.ToolStripSeparator5, Me.tbrEcho_BootloaderCommands})
        Me.tbrEcho.Image = CType(resources.GetObject("tbrEcho.Image"), System.Drawing.Image)
        Me.tbrEcho.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrEcho.Name = "tbrEcho"
        Me.tbrEcho.Size = New System.Drawing.Size(62, 22)
        Me.tbrEcho.Text = "Filter"
        '
        'tbrEcho_ReceiveSelective
        '
        Me.tbrEcho_ReceiveSelective.Checked = True
        Me.tbrEcho_ReceiveSelective.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tbrEcho_ReceiveSelective.Name = "tbrEcho_ReceiveSelective"
        Me.tbrEcho_ReceiveSelective.Size = New System.Drawing.Size(227, 22)
        Me.tbrEcho_ReceiveSelective.Text = "Echo received text Selectively"
        '
        'tbrEcho_ReceiveAll
        '
        Me.tbrEcho_ReceiveAll.Name = "tbrEcho_ReceiveAll"
        Me.tbrEcho_ReceiveAll.Size = New System.Drawing.Size(227, 22)
        Me.tbrEcho_ReceiveAll.Text = "Echo All received text"
        '
        'tbrEcho_ReceiveNone
        '
        Me.tbrEcho_ReceiveNone.Name = "tbrEcho_ReceiveNone"
        Me.tbrEcho_ReceiveNone.Size = New System.Drawing.Size(227, 22)
        Me.tbrEcho_ReceiveNone.Text = "Don't echo received text"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(224, 6)
        '
        'tbrEcho_Transmit
        '
        Me.tbrEcho_Transmit.CheckOnClick = True
        Me.tbrEcho_Transmit.Name = "tbrEcho_Transmit"
        Me.tbrEcho_Transmit.Size = New System.Drawing.Size(227, 22)
        Me.tbrEcho_Transmit.Text = "Echo commands"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(224, 6)
        '
        'tbrEcho_BootloaderCommands
        '
        Me.tbrEcho_BootloaderCommands.Name = "tbrEcho_BootloaderCommands"
        Me.tbrEcho_BootloaderCommands.Size = New System.Drawing.Size(227, 22)
        Me.tbrEcho_BootloaderCommands.Text = "Echo bootloader commands"
        '
        'tbrHelp
        '
        Me.tbrHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tbrHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrHelpContents, Me.tbrUSBHelpContents, Me.ToolStripSeparator3, Me.mnuViewLog, Me.mnuEmailLogFile, Me.ToolStripSeparator4, Me.CheckForUpdateToolStripMenuItem, Me.tbrAbout})
        Me.tbrHelp.Image = CType(resources.GetObject("tbrHelp.Image"), System.Drawing.Image)
        Me.tbrHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrHelp.Name = "tbrHelp"
        Me.tbrHelp.Size = New System.Drawing.Size(61, 22)
        Me.tbrHelp.Text = "Help"
        '
        'tbrHelpContents
        '
        Me.tbrHelpContents.Name = "tbrHelpContents"
        Me.tbrHelpContents.Size = New System.Drawing.Size(221, 22)
        Me.tbrHelpContents.Text = "Firmware Programmer Help"
        '
        'tbrUSBHelpContents
        '
        Me.tbrUSBHelpContents.Name = "tbrUSBHelpContents"
        Me.tbrUSBHelpContents.Size = New System.Drawing.Size(221, 22)
        Me.tbrUSBHelpContents.Text = "USB Driver Help"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(218, 6)
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(221, 22)
        Me.mnuViewLog.Text = "View log"
        '
        'mnuEmailLogFile
        '
        Me.mnuEmailLogFile.Name = "mnuEmailLogFile"
        Me.mnuEmailLogFile.Size = New System.Drawing.Size(221, 22)
        Me.mnuEmailLogFile.Text = "Email log to..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(218, 6)
        '
        'CheckForUpdateToolStripMenuItem
        '
        Me.CheckForUpdateToolStripMenuItem.Name = "CheckForUpdateToolStripMenuItem"
        Me.CheckForUpdateToolStripMenuItem.Size = New System.Drawing.Size(221, 22)
        Me.CheckForUpdateToolStripMenuItem.Text = "Check for update..."
        '
        'tbrAbout
        '
        Me.tbrAbout.Name = "tbrAbout"
        Me.tbrAbout.Size = New System.Drawing.Size(221, 22)
        Me.tbrAbout.Text = "About"
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnExportProgramToText, Me.btnExportBootloaderToText})
        Me.ToolStripDropDownButton1.Image = CType(resources.GetObject("ToolStripDropDownButton1.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(29, 22)
        Me.ToolStripDropDownButton1.Text = "Export"
        '
        'btnExportProgramToText
        '
        Me.btnExportProgramToText.Enabled = False
        Me.btnExportProgramToText.Name = "btnExportProgramToText"
        Me.btnExportProgramToText.Size = New System.Drawing.Size(280, 22)
        Me.btnExportProgramToText.Text = "Export program file memory to text..."
        '
        'btnExportBootloaderToText
        '
        Me.btnExportBootloaderToText.Enabled = False
        Me.btnExportBootloaderToText.Name = "btnExportBootloaderToText"
        Me.btnExportBootloaderToText.Size = New System.Drawing.Size(280, 22)
        Me.btnExportBootloaderToText.Text = "Export bootloader file memory to text..."
        '
        'btnOptions
        '
        Me.btnOptions.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnOptions.Image = CType(resources.GetObject("btnOptions.Image"), System.Drawing.Image)
        Me.btnOptions.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnOptions.Name = "btnOptions"
        Me.btnOptions.Size = New System.Drawing.Size(23, 22)
        Me.btnOptions.Text = "Options"
        '
        'dlgOpen
        '
        Me.dlgOpen.FileName = "OpenFileDialog1"
        '
        'hlp
        '
        Me.hlp.HelpNamespace = "Firmware Programmer.chm"
        '
        'dlgSave
        '
        Me.dlgSave.DefaultExt = "hex"
        Me.dlgSave.Filter = "Hex files (*.hex)|*.hex"
        Me.dlgSave.Title = "Save hex file"
        '
        'wProgramming
        '
        Me.wProgramming.WorkerReportsProgress = True
        Me.wProgramming.WorkerSupportsCancellation = True
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.pnlOutput)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.pnlControls)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(592, 585)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(592, 610)
        Me.ToolStripContainer1.TabIndex = 4
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.tbrOutput)
        '
        'pnlOutput
        '
        Me.pnlOutput.Controls.Add(Me.rtbOutput)
        Me.pnlOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlOutput.Location = New System.Drawing.Point(0, 0)
        Me.pnlOutput.Name = "pnlOutput"
        Me.pnlOutput.Size = New System.Drawing.Size(383, 585)
        Me.pnlOutput.TabIndex = 5
        '
        'rtbOutput
        '
        Me.rtbOutput.AllowDrop = True
        Me.rtbOutput.ContextMenuStrip = Me.ContextMenuStrip1
        Me.rtbOutput.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.rtbOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbOutput.HideSelection = False
        Me.rtbOutput.Location = New System.Drawing.Point(0, 0)
        Me.rtbOutput.Name = "rtbOutput"
        Me.rtbOutput.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedBoth
        Me.rtbOutput.ShowSelectionMargin = True
        Me.rtbOutput.Size = New System.Drawing.Size(383, 585)
        Me.rtbOutput.TabIndex = 1
        Me.rtbOutput.TabStop = False
        Me.rtbOutput.Text = ""
        '
        'pnlControls
        '
        Me.pnlControls.Controls.Add(Me.tabPages)
        Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlControls.Location = New System.Drawing.Point(383, 0)
        Me.pnlControls.Name = "pnlControls"
        Me.pnlControls.Size = New System.Drawing.Size(209, 585)
        Me.pnlControls.TabIndex = 4
        '
        'tabPages
        '
        Me.tabPages.Controls.Add(Me.tabProgram)
        Me.tabPages.Controls.Add(Me.tabBootloader)
        Me.tabPages.Controls.Add(Me.tabTerminal)
        Me.tabPages.Controls.Add(Me.tabPic)
        Me.tabPages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabPages.Location = New System.Drawing.Point(0, 0)
        Me.tabPages.Name = "tabPages"
        Me.tabPages.SelectedIndex = 0
        Me.tabPages.Size = New System.Drawing.Size(209, 585)
        Me.tabPages.TabIndex = 4
        '
        'tabProgram
        '
        Me.tabProgram.Controls.Add(Me.btnPortRefresh)
        Me.tabProgram.Controls.Add(Me.lblProgrammingPort)
        Me.tabProgram.Controls.Add(Me.cboPort)
        Me.tabProgram.Controls.Add(Me.lblPressESC)
        Me.tabProgram.Controls.Add(Me.pbar)
        Me.tabProgram.Controls.Add(Me.lblProgrammingFile)
        Me.tabProgram.Controls.Add(Me.btnOpenFile)
        Me.tabProgram.Controls.Add(Me.lblStart)
        Me.tabProgram.Controls.Add(Me.txtFile)
        Me.tabProgram.Controls.Add(Me.btnAuto)
        Me.tabProgram.Controls.Add(Me.btnStart)
        Me.tabProgram.Controls.Add(Me.chkLoadFile)
        Me.tabProgram.Controls.Add(Me.chkStart)
        Me.tabProgram.Controls.Add(Me.btnLoadFile)
        Me.tabProgram.Controls.Add(Me.btnRead)
        Me.tabProgram.Controls.Add(Me.lblLoadFile)
        Me.tabProgram.Controls.Add(Me.chkConnect)
        Me.tabProgram.Controls.Add(Me.lblSkip)
        Me.tabProgram.Controls.Add(Me.btnConnect)
        Me.tabProgram.Controls.Add(Me.chkSkip)
        Me.tabProgram.Controls.Add(Me.lblConnect)
        Me.tabProgram.Controls.Add(Me.lblAuto)
        Me.tabProgram.Controls.Add(Me.lblRead)
        Me.tabProgram.Controls.Add(Me.chkAuto)
        Me.tabProgram.Controls.Add(Me.chkErase)
        Me.tabProgram.Controls.Add(Me.lblCheckCRC)
        Me.tabProgram.Controls.Add(Me.btnErase)
        Me.tabProgram.Controls.Add(Me.chkCheckCRC)
        Me.tabProgram.Controls.Add(Me.lblErase)
        Me.tabProgram.Controls.Add(Me.btnCheckCRC)
        Me.tabProgram.Controls.Add(Me.chkProgram)
        Me.tabProgram.Controls.Add(Me.btnProgram)
        Me.tabProgram.Controls.Add(Me.lblVerify)
        Me.tabProgram.Controls.Add(Me.lblProgram)
        Me.tabProgram.Controls.Add(Me.btnVerify)
        Me.tabProgram.Controls.Add(Me.chkVerify)
        Me.tabProgram.Location = New System.Drawing.Point(4, 22)
        Me.tabProgram.Name = "tabProgram"
        Me.tabProgram.Padding = New System.Windows.Forms.Padding(3)
        Me.tabProgram.Size = New System.Drawing.Size(201, 559)
        Me.tabProgram.TabIndex = 0
        Me.tabProgram.Text = "Programming"
        Me.tabProgram.UseVisualStyleBackColor = True
        '
        'btnPortRefresh
        '
        Me.btnPortRefresh.Image = My.Resources.Resources.tbrRefresh_16
        Me.btnPortRefresh.Location = New System.Drawing.Point(170, 56)
        Me.btnPortRefresh.Name = "btnPortRefresh"
        Me.btnPortRefresh.Size = New System.Drawing.Size(23, 23)
        Me.btnPortRefresh.TabIndex = 33
        Me.btnPortRefresh.UseVisualStyleBackColor = True
        '
        'lblProgrammingPort
        '
        Me.lblProgrammingPort.AutoSize = True
        Me.lblProgrammingPort.Location = New System.Drawing.Point(3, 41)
        Me.lblProgrammingPort.Name = "lblProgrammingPort"
        Me.lblProgrammingPort.Size = New System.Drawing.Size(89, 13)
        Me.lblProgrammingPort.TabIndex = 32
        Me.lblProgrammingPort.Text = "Programming port"
        '
        'cboPort
        '
        Me.cboPort.FormattingEnabled = True
        Me.cboPort.Location = New System.Drawing.Point(6, 57)
        Me.cboPort.Name = "cboPort"
        Me.cboPort.Size = New System.Drawing.Size(158, 21)
        Me.cboPort.TabIndex = 31
        '
        'lblPressESC
        '
        Me.lblPressESC.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblPressESC.Location = New System.Drawing.Point(3, 523)
        Me.lblPressESC.Name = "lblPressESC"
        Me.lblPressESC.Size = New System.Drawing.Size(195, 16)
        Me.lblPressESC.TabIndex = 30
        Me.lblPressESC.Text = "Press ESC to cancel"
        Me.lblPressESC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblPressESC.Visible = False
        '
        'pbar
        '
        Me.pbar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pbar.Location = New System.Drawing.Point(3, 539)
        Me.pbar.Name = "pbar"
        Me.pbar.Size = New System.Drawing.Size(195, 17)
        Me.pbar.TabIndex = 29
        '
        'lblProgrammingFile
        '
        Me.lblProgrammingFile.AutoSize = True
        Me.lblProgrammingFile.Location = New System.Drawing.Point(3, 3)
        Me.lblProgrammingFile.Name = "lblProgrammingFile"
        Me.lblProgrammingFile.Size = New System.Drawing.Size(84, 13)
        Me.lblProgrammingFile.TabIndex = 7
        Me.lblProgrammingFile.Text = "Programming file"
        '
        'btnOpenFile
        '
        Me.btnOpenFile.Image = My.Resources.Resources.tbrOpen_16
        Me.btnOpenFile.Location = New System.Drawing.Point(170, 17)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(23, 23)
        Me.btnOpenFile.TabIndex = 6
        Me.btnOpenFile.UseVisualStyleBackColor = True
        '
        'lblStart
        '
        Me.lblStart.AutoSize = True
        Me.lblStart.Location = New System.Drawing.Point(108, 419)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(39, 13)
        Me.lblStart.TabIndex = 28
        Me.lblStart.Text = "lblStart"
        '
        'txtFile
        '
        Me.txtFile.AllowDrop = True
        Me.txtFile.Location = New System.Drawing.Point(6, 19)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(158, 20)
        Me.txtFile.TabIndex = 5
        '
        'btnAuto
        '
        Me.btnAuto.Location = New System.Drawing.Point(6, 84)
        Me.btnAuto.Name = "btnAuto"
        Me.btnAuto.Size = New System.Drawing.Size(187, 46)
        Me.btnAuto.TabIndex = 1
        Me.btnAuto.Text = "Auto (as checked)"
        Me.btnAuto.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(27, 414)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 27
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'chkLoadFile
        '
        Me.chkLoadFile.AutoSize = True
        Me.chkLoadFile.Location = New System.Drawing.Point(6, 177)
        Me.chkLoadFile.Name = "chkLoadFile"
        Me.chkLoadFile.Size = New System.Drawing.Size(15, 14)
        Me.chkLoadFile.TabIndex = 2
        Me.chkLoadFile.UseVisualStyleBackColor = True
        '
        'chkStart
        '
        Me.chkStart.AutoSize = True
        Me.chkStart.Location = New System.Drawing.Point(6, 419)
        Me.chkStart.Name = "chkStart"
        Me.chkStart.Size = New System.Drawing.Size(15, 14)
        Me.chkStart.TabIndex = 26
        Me.chkStart.UseVisualStyleBackColor = True
        '
        'btnLoadFile
        '
        Me.btnLoadFile.Location = New System.Drawing.Point(27, 172)
        Me.btnLoadFile.Name = "btnLoadFile"
        Me.btnLoadFile.Size = New System.Drawing.Size(75, 23)
        Me.btnLoadFile.TabIndex = 3
        Me.btnLoadFile.Text = "Open file"
        Me.btnLoadFile.UseVisualStyleBackColor = True
        '
        'btnRead
        '
        Me.btnRead.Location = New System.Drawing.Point(27, 230)
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Size = New System.Drawing.Size(75, 23)
        Me.btnRead.TabIndex = 25
        Me.btnRead.Text = "Read/Save"
        Me.btnRead.UseVisualStyleBackColor = True
        '
        'lblLoadFile
        '
        Me.lblLoadFile.AutoSize = True
        Me.lblLoadFile.Location = New System.Drawing.Point(108, 177)
        Me.lblLoadFile.Name = "lblLoadFile"
        Me.lblLoadFile.Size = New System.Drawing.Size(57, 13)
        Me.lblLoadFile.TabIndex = 4
        Me.lblLoadFile.Text = "lblLoadFile"
        '
        'chkConnect
        '
        Me.chkConnect.AutoSize = True
        Me.chkConnect.Enabled = False
        Me.chkConnect.Location = New System.Drawing.Point(6, 206)
        Me.chkConnect.Name = "chkConnect"
        Me.chkConnect.Size = New System.Drawing.Size(15, 14)
        Me.chkConnect.TabIndex = 5
        Me.chkConnect.UseVisualStyleBackColor = True
        '
        'lblSkip
        '
        Me.lblSkip.Location = New System.Drawing.Point(43, 288)
        Me.lblSkip.Name = "lblSkip"
        Me.lblSkip.Size = New System.Drawing.Size(135, 29)
        Me.lblSkip.TabIndex = 23
        Me.lblSkip.Text = "Skip below items if target CRC matches file CRC"
        '
        'btnConnect
        '
        Me.btnConnect.Appearance = System.Windows.Forms.Appearance.Button
        Me.btnConnect.AutoCheck = False
        Me.btnConnect.Location = New System.Drawing.Point(27, 201)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(75, 23)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'chkSkip
        '
        Me.chkSkip.AutoSize = True
        Me.chkSkip.Location = New System.Drawing.Point(27, 288)
        Me.chkSkip.Name = "chkSkip"
        Me.chkSkip.Size = New System.Drawing.Size(15, 14)
        Me.chkSkip.TabIndex = 22
        Me.chkSkip.UseVisualStyleBackColor = True
        '
        'lblConnect
        '
        Me.lblConnect.AutoSize = True
        Me.lblConnect.Location = New System.Drawing.Point(108, 206)
        Me.lblConnect.Name = "lblConnect"
        Me.lblConnect.Size = New System.Drawing.Size(57, 13)
        Me.lblConnect.TabIndex = 7
        Me.lblConnect.Text = "lblConnect"
        '
        'lblAuto
        '
        Me.lblAuto.AutoSize = True
        Me.lblAuto.Location = New System.Drawing.Point(27, 148)
        Me.lblAuto.Name = "lblAuto"
        Me.lblAuto.Size = New System.Drawing.Size(159, 13)
        Me.lblAuto.TabIndex = 21
        Me.lblAuto.Text = "Auto run on USB connect event"
        '
        'lblRead
        '
        Me.lblRead.AutoSize = True
        Me.lblRead.Location = New System.Drawing.Point(108, 235)
        Me.lblRead.Name = "lblRead"
        Me.lblRead.Size = New System.Drawing.Size(43, 13)
        Me.lblRead.TabIndex = 7
        Me.lblRead.Text = "lblRead"
        '
        'chkAuto
        '
        Me.chkAuto.AutoSize = True
        Me.chkAuto.Location = New System.Drawing.Point(6, 148)
        Me.chkAuto.Name = "chkAuto"
        Me.chkAuto.Size = New System.Drawing.Size(15, 14)
        Me.chkAuto.TabIndex = 20
        Me.chkAuto.UseVisualStyleBackColor = True
        '
        'chkErase
        '
        Me.chkErase.AutoSize = True
        Me.chkErase.Location = New System.Drawing.Point(6, 332)
        Me.chkErase.Name = "chkErase"
        Me.chkErase.Size = New System.Drawing.Size(15, 14)
        Me.chkErase.TabIndex = 8
        Me.chkErase.UseVisualStyleBackColor = True
        '
        'lblCheckCRC
        '
        Me.lblCheckCRC.AutoSize = True
        Me.lblCheckCRC.Location = New System.Drawing.Point(108, 264)
        Me.lblCheckCRC.Name = "lblCheckCRC"
        Me.lblCheckCRC.Size = New System.Drawing.Size(70, 13)
        Me.lblCheckCRC.TabIndex = 19
        Me.lblCheckCRC.Text = "lblCheckCRC"
        '
        'btnErase
        '
        Me.btnErase.Location = New System.Drawing.Point(27, 327)
        Me.btnErase.Name = "btnErase"
        Me.btnErase.Size = New System.Drawing.Size(75, 23)
        Me.btnErase.TabIndex = 9
        Me.btnErase.Text = "Erase"
        Me.btnErase.UseVisualStyleBackColor = True
        '
        'chkCheckCRC
        '
        Me.chkCheckCRC.AutoSize = True
        Me.chkCheckCRC.Location = New System.Drawing.Point(6, 264)
        Me.chkCheckCRC.Name = "chkCheckCRC"
        Me.chkCheckCRC.Size = New System.Drawing.Size(15, 14)
        Me.chkCheckCRC.TabIndex = 18
        Me.chkCheckCRC.UseVisualStyleBackColor = True
        '
        'lblErase
        '
        Me.lblErase.AutoSize = True
        Me.lblErase.Location = New System.Drawing.Point(108, 332)
        Me.lblErase.Name = "lblErase"
        Me.lblErase.Size = New System.Drawing.Size(44, 13)
        Me.lblErase.TabIndex = 10
        Me.lblErase.Text = "lblErase"
        '
        'btnCheckCRC
        '
        Me.btnCheckCRC.Location = New System.Drawing.Point(27, 259)
        Me.btnCheckCRC.Name = "btnCheckCRC"
        Me.btnCheckCRC.Size = New System.Drawing.Size(75, 23)
        Me.btnCheckCRC.TabIndex = 17
        Me.btnCheckCRC.Text = "Check CRC"
        Me.btnCheckCRC.UseVisualStyleBackColor = True
        '
        'chkProgram
        '
        Me.chkProgram.AutoSize = True
        Me.chkProgram.Location = New System.Drawing.Point(6, 361)
        Me.chkProgram.Name = "chkProgram"
        Me.chkProgram.Size = New System.Drawing.Size(15, 14)
        Me.chkProgram.TabIndex = 11
        Me.chkProgram.UseVisualStyleBackColor = True
        '
        'btnProgram
        '
        Me.btnProgram.Location = New System.Drawing.Point(27, 356)
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.Size = New System.Drawing.Size(75, 23)
        Me.btnProgram.TabIndex = 12
        Me.btnProgram.Text = "Program"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'lblVerify
        '
        Me.lblVerify.AutoSize = True
        Me.lblVerify.Location = New System.Drawing.Point(108, 390)
        Me.lblVerify.Name = "lblVerify"
        Me.lblVerify.Size = New System.Drawing.Size(43, 13)
        Me.lblVerify.TabIndex = 16
        Me.lblVerify.Text = "lblVerify"
        '
        'lblProgram
        '
        Me.lblProgram.AutoSize = True
        Me.lblProgram.Location = New System.Drawing.Point(108, 361)
        Me.lblProgram.Name = "lblProgram"
        Me.lblProgram.Size = New System.Drawing.Size(56, 13)
        Me.lblProgram.TabIndex = 13
        Me.lblProgram.Text = "lblProgram"
        '
        'btnVerify
        '
        Me.btnVerify.Location = New System.Drawing.Point(27, 385)
        Me.btnVerify.Name = "btnVerify"
        Me.btnVerify.Size = New System.Drawing.Size(75, 23)
        Me.btnVerify.TabIndex = 15
        Me.btnVerify.Text = "Verify"
        Me.btnVerify.UseVisualStyleBackColor = True
        '
        'chkVerify
        '
        Me.chkVerify.AutoSize = True
        Me.chkVerify.Location = New System.Drawing.Point(6, 390)
        Me.chkVerify.Name = "chkVerify"
        Me.chkVerify.Size = New System.Drawing.Size(15, 14)
        Me.chkVerify.TabIndex = 14
        Me.chkVerify.UseVisualStyleBackColor = True
        '
        'tabBootloader
        '
        Me.tabBootloader.Controls.Add(Me.lnkBLDownloadUtility)
        Me.tabBootloader.Controls.Add(Me.lblBLMerge)
        Me.tabBootloader.Controls.Add(Me.lblBLProgram)
        Me.tabBootloader.Controls.Add(Me.btnBLMerge)
        Me.tabBootloader.Controls.Add(Me.btnBLProgram)
        Me.tabBootloader.Controls.Add(Me.txtBLPath)
        Me.tabBootloader.Controls.Add(Me.lblBLPath)
        Me.tabBootloader.Controls.Add(Me.btnOpenBootloaderUtility)
        Me.tabBootloader.Controls.Add(Me.txtBootloaderFile)
        Me.tabBootloader.Controls.Add(Me.lblBootloaderFile)
        Me.tabBootloader.Controls.Add(Me.btnOpenBootloaderFile)
        Me.tabBootloader.Location = New System.Drawing.Point(4, 22)
        Me.tabBootloader.Name = "tabBootloader"
        Me.tabBootloader.Padding = New System.Windows.Forms.Padding(3)
        Me.tabBootloader.Size = New System.Drawing.Size(201, 559)
        Me.tabBootloader.TabIndex = 1
        Me.tabBootloader.Text = "Bootloader"
        Me.tabBootloader.UseVisualStyleBackColor = True
        '
        'lnkBLDownloadUtility
        '
        Me.lnkBLDownloadUtility.AutoSize = True
        Me.lnkBLDownloadUtility.Location = New System.Drawing.Point(6, 95)
        Me.lnkBLDownloadUtility.Name = "lnkBLDownloadUtility"
        Me.lnkBLDownloadUtility.Size = New System.Drawing.Size(101, 13)
        Me.lnkBLDownloadUtility.TabIndex = 16
        Me.lnkBLDownloadUtility.TabStop = True
        Me.lnkBLDownloadUtility.Text = "Download the Utility"
        '
        'lblBLMerge
        '
        Me.lblBLMerge.AutoSize = True
        Me.lblBLMerge.Location = New System.Drawing.Point(87, 244)
        Me.lblBLMerge.Name = "lblBLMerge"
        Me.lblBLMerge.Size = New System.Drawing.Size(60, 13)
        Me.lblBLMerge.TabIndex = 15
        Me.lblBLMerge.Text = "lblBLMerge"
        Me.lblBLMerge.Visible = False
        '
        'lblBLProgram
        '
        Me.lblBLProgram.AutoSize = True
        Me.lblBLProgram.Location = New System.Drawing.Point(87, 154)
        Me.lblBLProgram.Name = "lblBLProgram"
        Me.lblBLProgram.Size = New System.Drawing.Size(69, 13)
        Me.lblBLProgram.TabIndex = 15
        Me.lblBLProgram.Text = "lblBLProgram"
        '
        'btnBLMerge
        '
        Me.btnBLMerge.Location = New System.Drawing.Point(6, 239)
        Me.btnBLMerge.Name = "btnBLMerge"
        Me.btnBLMerge.Size = New System.Drawing.Size(75, 23)
        Me.btnBLMerge.TabIndex = 14
        Me.btnBLMerge.Text = "Merge"
        Me.btnBLMerge.UseVisualStyleBackColor = True
        Me.btnBLMerge.Visible = False
        '
        'btnBLProgram
        '
        Me.btnBLProgram.Location = New System.Drawing.Point(6, 149)
        Me.btnBLProgram.Name = "btnBLProgram"
        Me.btnBLProgram.Size = New System.Drawing.Size(75, 23)
        Me.btnBLProgram.TabIndex = 14
        Me.btnBLProgram.Text = "Program"
        Me.btnBLProgram.UseVisualStyleBackColor = True
        '
        'txtBLPath
        '
        Me.txtBLPath.Location = New System.Drawing.Point(6, 72)
        Me.txtBLPath.Name = "txtBLPath"
        Me.txtBLPath.Size = New System.Drawing.Size(158, 20)
        Me.txtBLPath.TabIndex = 11
        '
        'lblBLPath
        '
        Me.lblBLPath.AutoSize = True
        Me.lblBLPath.Location = New System.Drawing.Point(3, 56)
        Me.lblBLPath.Name = "lblBLPath"
        Me.lblBLPath.Size = New System.Drawing.Size(120, 13)
        Me.lblBLPath.TabIndex = 13
        Me.lblBLPath.Text = "Path to bootloader utility"
        '
        'btnOpenBootloaderUtility
        '
        Me.btnOpenBootloaderUtility.Image = My.Resources.Resources.tbrOpen_16
        Me.btnOpenBootloaderUtility.Location = New System.Drawing.Point(170, 70)
        Me.btnOpenBootloaderUtility.Name = "btnOpenBootloaderUtility"
        Me.btnOpenBootloaderUtility.Size = New System.Drawing.Size(23, 23)
        Me.btnOpenBootloaderUtility.TabIndex = 12
        Me.btnOpenBootloaderUtility.UseVisualStyleBackColor = True
        '
        'txtBootloaderFile
        '
        Me.txtBootloaderFile.AllowDrop = True
        Me.txtBootloaderFile.Location = New System.Drawing.Point(6, 19)
        Me.txtBootloaderFile.Name = "txtBootloaderFile"
        Me.txtBootloaderFile.Size = New System.Drawing.Size(158, 20)
        Me.txtBootloaderFile.TabIndex = 8
        '
        'lblBootloaderFile
        '
        Me.lblBootloaderFile.AutoSize = True
        Me.lblBootloaderFile.Location = New System.Drawing.Point(3, 3)
        Me.lblBootloaderFile.Name = "lblBootloaderFile"
        Me.lblBootloaderFile.Size = New System.Drawing.Size(74, 13)
        Me.lblBootloaderFile.TabIndex = 10
        Me.lblBootloaderFile.Text = "Bootloader file"
        '
        'btnOpenBootloaderFile
        '
        Me.btnOpenBootloaderFile.Image = My.Resources.Resources.tbrOpen_16
        Me.btnOpenBootloaderFile.Location = New System.Drawing.Point(170, 17)
        Me.btnOpenBootloaderFile.Name = "btnOpenBootloaderFile"
        Me.btnOpenBootloaderFile.Size = New System.Drawing.Size(23, 23)
        Me.btnOpenBootloaderFile.TabIndex = 9
        Me.btnOpenBootloaderFile.UseVisualStyleBackColor = True
        '
        'tabTerminal
        '
        Me.tabTerminal.Controls.Add(Me.ToolStripContainer2)
        Me.tabTerminal.Location = New System.Drawing.Point(4, 22)
        Me.tabTerminal.Name = "tabTerminal"
        Me.tabTerminal.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTerminal.Size = New System.Drawing.Size(201, 559)
        Me.tabTerminal.TabIndex = 2
        Me.tabTerminal.Text = "Terminal"
        Me.tabTerminal.UseVisualStyleBackColor = True
        '
        'tabPic
        '
        Me.tabPic.Location = New System.Drawing.Point(4, 22)
        Me.tabPic.Name = "tabPic"
        Me.tabPic.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPic.Size = New System.Drawing.Size(201, 559)
        Me.tabPic.TabIndex = 3
        Me.tabPic.Text = "PIC"
        Me.tabPic.UseVisualStyleBackColor = True
        '
        'hlpUSB
        '
        Me.hlpUSB.HelpNamespace = "USBDriverHelp.chm"
        '
        'ToolStripContainer2
        '
        '
        'ToolStripContainer2.ContentPanel
        '
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.pnlCapturing)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.linkHelpTerminalMode)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.lblKeystrokeCapture)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.rdoKeyStrokeCaptureOff)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.rdoKeyStrokeCaptureOn)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.ctlCommPort)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.lblKeyStrokeInstruction)
        Me.ToolStripContainer2.ContentPanel.Size = New System.Drawing.Size(195, 528)
        Me.ToolStripContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer2.Location = New System.Drawing.Point(3, 3)
        Me.ToolStripContainer2.Name = "ToolStripContainer2"
        Me.ToolStripContainer2.Size = New System.Drawing.Size(195, 553)
        Me.ToolStripContainer2.TabIndex = 1
        Me.ToolStripContainer2.Text = "ToolStripContainer2"
        '
        'pnlCapturing
        '
        Me.pnlCapturing.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCapturing.Controls.Add(Me.lblTerminalFileLog)
        Me.pnlCapturing.Controls.Add(Me.btnTerminalCaptureDelete)
        Me.pnlCapturing.Controls.Add(Me.btnTerminalEmailCaptureFile)
        Me.pnlCapturing.Controls.Add(Me.txtTerminalFileCaptureFilename)
        Me.pnlCapturing.Controls.Add(Me.Label1)
        Me.pnlCapturing.Controls.Add(Me.btnTerminalFileCaptureBrowse)
        Me.pnlCapturing.Controls.Add(Me.rdoTerminalFileCaptureOff)
        Me.pnlCapturing.Controls.Add(Me.rdoTerminalFileCaptureOn)
        Me.pnlCapturing.Location = New System.Drawing.Point(0, 240)
        Me.pnlCapturing.Name = "pnlCapturing"
        Me.pnlCapturing.Size = New System.Drawing.Size(195, 77)
        Me.pnlCapturing.TabIndex = 15
        '
        'lblTerminalFileLog
        '
        Me.lblTerminalFileLog.AutoSize = True
        Me.lblTerminalFileLog.Location = New System.Drawing.Point(0, 0)
        Me.lblTerminalFileLog.Name = "lblTerminalFileLog"
        Me.lblTerminalFileLog.Size = New System.Drawing.Size(94, 13)
        Me.lblTerminalFileLog.TabIndex = 10
        Me.lblTerminalFileLog.Text = "Capturing filename"
        '
        'btnTerminalCaptureDelete
        '
        Me.btnTerminalCaptureDelete.Image = My.Resources.Resources.tbrDelete_16
        Me.btnTerminalCaptureDelete.Location = New System.Drawing.Point(138, 39)
        Me.btnTerminalCaptureDelete.Name = "btnTerminalCaptureDelete"
        Me.btnTerminalCaptureDelete.Size = New System.Drawing.Size(23, 23)
        Me.btnTerminalCaptureDelete.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.btnTerminalCaptureDelete, "Delete an existing capture file")
        Me.btnTerminalCaptureDelete.UseVisualStyleBackColor = True
        '
        'btnTerminalEmailCaptureFile
        '
        Me.btnTerminalEmailCaptureFile.Image = My.Resources.Resources.tbrEmail_16
        Me.btnTerminalEmailCaptureFile.Location = New System.Drawing.Point(167, 39)
        Me.btnTerminalEmailCaptureFile.Name = "btnTerminalEmailCaptureFile"
        Me.btnTerminalEmailCaptureFile.Size = New System.Drawing.Size(23, 23)
        Me.btnTerminalEmailCaptureFile.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.btnTerminalEmailCaptureFile, "Open an email with the capture file attached")
        Me.btnTerminalEmailCaptureFile.UseVisualStyleBackColor = True
        '
        'txtTerminalFileCaptureFilename
        '
        Me.txtTerminalFileCaptureFilename.AllowDrop = True
        Me.txtTerminalFileCaptureFilename.Location = New System.Drawing.Point(3, 16)
        Me.txtTerminalFileCaptureFilename.Name = "txtTerminalFileCaptureFilename"
        Me.txtTerminalFileCaptureFilename.ReadOnly = True
        Me.txtTerminalFileCaptureFilename.Size = New System.Drawing.Size(158, 20)
        Me.txtTerminalFileCaptureFilename.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(0, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "File capturing is..."
        '
        'btnTerminalFileCaptureBrowse
        '
        Me.btnTerminalFileCaptureBrowse.Image = My.Resources.Resources.tbrOpen_16
        Me.btnTerminalFileCaptureBrowse.Location = New System.Drawing.Point(167, 14)
        Me.btnTerminalFileCaptureBrowse.Name = "btnTerminalFileCaptureBrowse"
        Me.btnTerminalFileCaptureBrowse.Size = New System.Drawing.Size(23, 23)
        Me.btnTerminalFileCaptureBrowse.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.btnTerminalFileCaptureBrowse, "Set a location of the capture file")
        Me.btnTerminalFileCaptureBrowse.UseVisualStyleBackColor = True
        '
        'rdoTerminalFileCaptureOff
        '
        Me.rdoTerminalFileCaptureOff.AutoSize = True
        Me.rdoTerminalFileCaptureOff.Location = New System.Drawing.Point(55, 55)
        Me.rdoTerminalFileCaptureOff.Margin = New System.Windows.Forms.Padding(3, 1, 3, 3)
        Me.rdoTerminalFileCaptureOff.Name = "rdoTerminalFileCaptureOff"
        Me.rdoTerminalFileCaptureOff.Size = New System.Drawing.Size(39, 17)
        Me.rdoTerminalFileCaptureOff.TabIndex = 12
        Me.rdoTerminalFileCaptureOff.TabStop = True
        Me.rdoTerminalFileCaptureOff.Text = "Off"
        Me.rdoTerminalFileCaptureOff.UseVisualStyleBackColor = True
        '
        'rdoTerminalFileCaptureOn
        '
        Me.rdoTerminalFileCaptureOn.AutoSize = True
        Me.rdoTerminalFileCaptureOn.Location = New System.Drawing.Point(9, 55)
        Me.rdoTerminalFileCaptureOn.Margin = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.rdoTerminalFileCaptureOn.Name = "rdoTerminalFileCaptureOn"
        Me.rdoTerminalFileCaptureOn.Size = New System.Drawing.Size(39, 17)
        Me.rdoTerminalFileCaptureOn.TabIndex = 11
        Me.rdoTerminalFileCaptureOn.TabStop = True
        Me.rdoTerminalFileCaptureOn.Text = "On"
        Me.rdoTerminalFileCaptureOn.UseVisualStyleBackColor = True
        '
        'linkHelpTerminalMode
        '
        Me.linkHelpTerminalMode.AutoSize = True
        Me.hlp.SetHelpKeyword(Me.linkHelpTerminalMode, "Terminal Mode")
        Me.linkHelpTerminalMode.Location = New System.Drawing.Point(6, 218)
        Me.linkHelpTerminalMode.Name = "linkHelpTerminalMode"
        Me.hlp.SetShowHelp(Me.linkHelpTerminalMode, True)
        Me.linkHelpTerminalMode.Size = New System.Drawing.Size(102, 13)
        Me.linkHelpTerminalMode.TabIndex = 5
        Me.linkHelpTerminalMode.TabStop = True
        Me.linkHelpTerminalMode.Text = "Terminal Mode Help"
        '
        'lblKeystrokeCapture
        '
        Me.lblKeystrokeCapture.AutoSize = True
        Me.lblKeystrokeCapture.Location = New System.Drawing.Point(0, 106)
        Me.lblKeystrokeCapture.Name = "lblKeystrokeCapture"
        Me.lblKeystrokeCapture.Size = New System.Drawing.Size(120, 13)
        Me.lblKeystrokeCapture.TabIndex = 4
        Me.lblKeystrokeCapture.Text = "Keystroke capturing is..."
        '
        'rdoKeyStrokeCaptureOff
        '
        Me.rdoKeyStrokeCaptureOff.AutoSize = True
        Me.rdoKeyStrokeCaptureOff.Location = New System.Drawing.Point(55, 122)
        Me.rdoKeyStrokeCaptureOff.Margin = New System.Windows.Forms.Padding(3, 1, 3, 3)
        Me.rdoKeyStrokeCaptureOff.Name = "rdoKeyStrokeCaptureOff"
        Me.rdoKeyStrokeCaptureOff.Size = New System.Drawing.Size(39, 17)
        Me.rdoKeyStrokeCaptureOff.TabIndex = 3
        Me.rdoKeyStrokeCaptureOff.TabStop = True
        Me.rdoKeyStrokeCaptureOff.Text = "Off"
        Me.rdoKeyStrokeCaptureOff.UseVisualStyleBackColor = True
        '
        'rdoKeyStrokeCaptureOn
        '
        Me.rdoKeyStrokeCaptureOn.AutoSize = True
        Me.rdoKeyStrokeCaptureOn.Location = New System.Drawing.Point(9, 122)
        Me.rdoKeyStrokeCaptureOn.Margin = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.rdoKeyStrokeCaptureOn.Name = "rdoKeyStrokeCaptureOn"
        Me.rdoKeyStrokeCaptureOn.Size = New System.Drawing.Size(39, 17)
        Me.rdoKeyStrokeCaptureOn.TabIndex = 2
        Me.rdoKeyStrokeCaptureOn.TabStop = True
        Me.rdoKeyStrokeCaptureOn.Text = "On"
        Me.rdoKeyStrokeCaptureOn.UseVisualStyleBackColor = True
        '
        'ctlCommPort
        '
        Me.ctlCommPort.BaudRate = ""
        Me.ctlCommPort.CommPort = Nothing
        Me.ctlCommPort.Location = New System.Drawing.Point(3, 17)
        Me.ctlCommPort.Name = "ctlCommPort"
        Me.ctlCommPort.Size = New System.Drawing.Size(187, 86)
        Me.ctlCommPort.TabIndex = 1
        '
        'lblKeyStrokeInstruction
        '
        Me.lblKeyStrokeInstruction.Location = New System.Drawing.Point(6, 142)
        Me.lblKeyStrokeInstruction.Name = "lblKeyStrokeInstruction"
        Me.lblKeyStrokeInstruction.Size = New System.Drawing.Size(184, 76)
        Me.lblKeyStrokeInstruction.TabIndex = 0
        Me.lblKeyStrokeInstruction.Text = "Open the comm port and start typing to send keystrokes through it." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Refer to t" & _
            "he help topic 'Terminal Mode' for some commands."
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 610)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.HelpButton = True
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(300, 470)
        Me.Name = "frmMain"
        Me.Text = "Firmware Programmer"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.tbrOutput.ResumeLayout(False)
        Me.tbrOutput.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.pnlOutput.ResumeLayout(False)
        Me.pnlControls.ResumeLayout(False)
        Me.tabPages.ResumeLayout(False)
        Me.tabProgram.ResumeLayout(False)
        Me.tabProgram.PerformLayout()
        Me.tabBootloader.ResumeLayout(False)
        Me.tabBootloader.PerformLayout()
        Me.tabTerminal.ResumeLayout(False)
        Me.ToolStripContainer2.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer2.ContentPanel.PerformLayout()
        Me.ToolStripContainer2.ResumeLayout(False)
        Me.ToolStripContainer2.PerformLayout()
        Me.pnlCapturing.ResumeLayout(False)
        Me.pnlCapturing.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
