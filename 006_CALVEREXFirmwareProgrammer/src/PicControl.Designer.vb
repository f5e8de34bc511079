<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PicControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lnkDownloadUtility = New System.Windows.Forms.LinkLabel
        Me.lblProgram = New System.Windows.Forms.Label
        Me.btnProgram = New System.Windows.Forms.Button
        Me.txtUtilityPath = New System.Windows.Forms.TextBox
        Me.lblUtilityPath = New System.Windows.Forms.Label
        Me.btnOpenUtility = New System.Windows.Forms.Button
        Me.txtHexFile = New System.Windows.Forms.TextBox
        Me.lblHexFile = New System.Windows.Forms.Label
        Me.btnOpenHexFile = New System.Windows.Forms.Button
        Me.btnErase = New System.Windows.Forms.Button
        Me.btnVerify = New System.Windows.Forms.Button
        Me.btnRead = New System.Windows.Forms.Button
        Me.btnReadInfo = New System.Windows.Forms.Button
        Me.lblTool = New System.Windows.Forms.Label
        Me.cboTools = New System.Windows.Forms.ComboBox
        Me.lnkProduct = New System.Windows.Forms.LinkLabel
        Me.lblUtilityMessage = New System.Windows.Forms.Label
        Me.chk5VPower = New System.Windows.Forms.CheckBox
        Me.txtCusomPic = New System.Windows.Forms.TextBox
        Me.lblCustomPic = New System.Windows.Forms.Label
        Me.chkEraseBeforeProgramming = New System.Windows.Forms.CheckBox
        Me.chkBatchMode = New System.Windows.Forms.CheckBox
        Me.chkReleaseReset = New System.Windows.Forms.CheckBox
        Me.btnReleaseReset = New System.Windows.Forms.Button
        Me.btnHoldReset = New System.Windows.Forms.Button
        Me.chkHoldInReset = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lnkDownloadUtility
        '
        Me.lnkDownloadUtility.AutoSize = True
        Me.lnkDownloadUtility.Location = New System.Drawing.Point(3, 126)
        Me.lnkDownloadUtility.Name = "lnkDownloadUtility"
        Me.lnkDownloadUtility.Size = New System.Drawing.Size(101, 13)
        Me.lnkDownloadUtility.TabIndex = 27
        Me.lnkDownloadUtility.TabStop = True
        Me.lnkDownloadUtility.Text = "Download the Utility"
        '
        'lblProgram
        '
        Me.lblProgram.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProgram.AutoSize = True
        Me.lblProgram.Location = New System.Drawing.Point(84, 414)
        Me.lblProgram.Name = "lblProgram"
        Me.lblProgram.Size = New System.Drawing.Size(56, 13)
        Me.lblProgram.TabIndex = 26
        Me.lblProgram.Text = "lblProgram"
        '
        'btnProgram
        '
        Me.btnProgram.Location = New System.Drawing.Point(3, 409)
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.Size = New System.Drawing.Size(75, 23)
        Me.btnProgram.TabIndex = 23
        Me.btnProgram.Text = "Program"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'txtUtilityPath
        '
        Me.txtUtilityPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUtilityPath.Location = New System.Drawing.Point(6, 103)
        Me.txtUtilityPath.Name = "txtUtilityPath"
        Me.txtUtilityPath.Size = New System.Drawing.Size(158, 20)
        Me.txtUtilityPath.TabIndex = 20
        '
        'lblUtilityPath
        '
        Me.lblUtilityPath.AutoSize = True
        Me.lblUtilityPath.Location = New System.Drawing.Point(3, 87)
        Me.lblUtilityPath.Name = "lblUtilityPath"
        Me.lblUtilityPath.Size = New System.Drawing.Size(107, 13)
        Me.lblUtilityPath.TabIndex = 22
        Me.lblUtilityPath.Text = "Path to external utility"
        '
        'btnOpenUtility
        '
        Me.btnOpenUtility.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenUtility.Image = My.Resources.Resources.tbrOpen_16
        Me.btnOpenUtility.Location = New System.Drawing.Point(170, 101)
        Me.btnOpenUtility.Name = "btnOpenUtility"
        Me.btnOpenUtility.Size = New System.Drawing.Size(23, 23)
        Me.btnOpenUtility.TabIndex = 21
        Me.btnOpenUtility.UseVisualStyleBackColor = True
        '
        'txtHexFile
        '
        Me.txtHexFile.AllowDrop = True
        Me.txtHexFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHexFile.Location = New System.Drawing.Point(6, 16)
        Me.txtHexFile.Name = "txtHexFile"
        Me.txtHexFile.Size = New System.Drawing.Size(158, 20)
        Me.txtHexFile.TabIndex = 17
        '
        'lblHexFile
        '
        Me.lblHexFile.AutoSize = True
        Me.lblHexFile.Location = New System.Drawing.Point(3, 0)
        Me.lblHexFile.Name = "lblHexFile"
        Me.lblHexFile.Size = New System.Drawing.Size(42, 13)
        Me.lblHexFile.TabIndex = 19
        Me.lblHexFile.Text = "Hex file"
        '
        'btnOpenHexFile
        '
        Me.btnOpenHexFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenHexFile.Image = My.Resources.Resources.tbrOpen_16
        Me.btnOpenHexFile.Location = New System.Drawing.Point(170, 14)
        Me.btnOpenHexFile.Name = "btnOpenHexFile"
        Me.btnOpenHexFile.Size = New System.Drawing.Size(23, 23)
        Me.btnOpenHexFile.TabIndex = 18
        Me.btnOpenHexFile.UseVisualStyleBackColor = True
        '
        'btnErase
        '
        Me.btnErase.Location = New System.Drawing.Point(3, 380)
        Me.btnErase.Name = "btnErase"
        Me.btnErase.Size = New System.Drawing.Size(75, 23)
        Me.btnErase.TabIndex = 28
        Me.btnErase.Text = "Erase"
        Me.btnErase.UseVisualStyleBackColor = True
        '
        'btnVerify
        '
        Me.btnVerify.Location = New System.Drawing.Point(3, 438)
        Me.btnVerify.Name = "btnVerify"
        Me.btnVerify.Size = New System.Drawing.Size(75, 23)
        Me.btnVerify.TabIndex = 29
        Me.btnVerify.Text = "Verify"
        Me.btnVerify.UseVisualStyleBackColor = True
        '
        'btnRead
        '
        Me.btnRead.Location = New System.Drawing.Point(3, 467)
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Size = New System.Drawing.Size(75, 23)
        Me.btnRead.TabIndex = 29
        Me.btnRead.Text = "Read"
        Me.btnRead.UseVisualStyleBackColor = True
        '
        'btnReadInfo
        '
        Me.btnReadInfo.Location = New System.Drawing.Point(3, 496)
        Me.btnReadInfo.Name = "btnReadInfo"
        Me.btnReadInfo.Size = New System.Drawing.Size(75, 23)
        Me.btnReadInfo.TabIndex = 29
        Me.btnReadInfo.Text = "Read Info"
        Me.btnReadInfo.UseVisualStyleBackColor = True
        '
        'lblTool
        '
        Me.lblTool.AutoSize = True
        Me.lblTool.Location = New System.Drawing.Point(3, 48)
        Me.lblTool.Name = "lblTool"
        Me.lblTool.Size = New System.Drawing.Size(88, 13)
        Me.lblTool.TabIndex = 30
        Me.lblTool.Text = "Programming tool"
        '
        'cboTools
        '
        Me.cboTools.FormattingEnabled = True
        Me.cboTools.Location = New System.Drawing.Point(6, 63)
        Me.cboTools.Name = "cboTools"
        Me.cboTools.Size = New System.Drawing.Size(158, 21)
        Me.cboTools.TabIndex = 31
        '
        'lnkProduct
        '
        Me.lnkProduct.AutoSize = True
        Me.lnkProduct.Location = New System.Drawing.Point(3, 139)
        Me.lnkProduct.Name = "lnkProduct"
        Me.lnkProduct.Size = New System.Drawing.Size(71, 13)
        Me.lnkProduct.TabIndex = 27
        Me.lnkProduct.TabStop = True
        Me.lnkProduct.Text = "Product page"
        '
        'lblUtilityMessage
        '
        Me.lblUtilityMessage.Location = New System.Drawing.Point(3, 157)
        Me.lblUtilityMessage.Name = "lblUtilityMessage"
        Me.lblUtilityMessage.Size = New System.Drawing.Size(190, 41)
        Me.lblUtilityMessage.TabIndex = 32
        Me.lblUtilityMessage.Text = "lblUtilityMessage"
        '
        'chk5VPower
        '
        Me.chk5VPower.AutoSize = True
        Me.chk5VPower.Location = New System.Drawing.Point(6, 201)
        Me.chk5VPower.Name = "chk5VPower"
        Me.chk5VPower.Size = New System.Drawing.Size(110, 17)
        Me.chk5VPower.TabIndex = 33
        Me.chk5VPower.Text = "Provide 5V power"
        Me.chk5VPower.UseVisualStyleBackColor = True
        '
        'txtCusomPic
        '
        Me.txtCusomPic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCusomPic.Location = New System.Drawing.Point(3, 323)
        Me.txtCusomPic.Name = "txtCusomPic"
        Me.txtCusomPic.Size = New System.Drawing.Size(187, 20)
        Me.txtCusomPic.TabIndex = 34
        '
        'lblCustomPic
        '
        Me.lblCustomPic.AutoSize = True
        Me.lblCustomPic.Location = New System.Drawing.Point(3, 307)
        Me.lblCustomPic.Name = "lblCustomPic"
        Me.lblCustomPic.Size = New System.Drawing.Size(118, 13)
        Me.lblCustomPic.TabIndex = 35
        Me.lblCustomPic.Text = "Custom PIC (ex: 16F73)"
        '
        'chkEraseBeforeProgramming
        '
        Me.chkEraseBeforeProgramming.AutoSize = True
        Me.chkEraseBeforeProgramming.Location = New System.Drawing.Point(3, 361)
        Me.chkEraseBeforeProgramming.Name = "chkEraseBeforeProgramming"
        Me.chkEraseBeforeProgramming.Size = New System.Drawing.Size(149, 17)
        Me.chkEraseBeforeProgramming.TabIndex = 36
        Me.chkEraseBeforeProgramming.Text = "Erase before programming"
        Me.chkEraseBeforeProgramming.UseVisualStyleBackColor = True
        '
        'chkBatchMode
        '
        Me.chkBatchMode.AutoSize = True
        Me.chkBatchMode.Location = New System.Drawing.Point(6, 222)
        Me.chkBatchMode.Name = "chkBatchMode"
        Me.chkBatchMode.Size = New System.Drawing.Size(83, 17)
        Me.chkBatchMode.TabIndex = 37
        Me.chkBatchMode.Text = "Batch mode"
        Me.chkBatchMode.UseVisualStyleBackColor = True
        '
        'chkReleaseReset
        '
        Me.chkReleaseReset.AutoSize = True
        Me.chkReleaseReset.Location = New System.Drawing.Point(6, 245)
        Me.chkReleaseReset.Name = "chkReleaseReset"
        Me.chkReleaseReset.Size = New System.Drawing.Size(114, 17)
        Me.chkReleaseReset.TabIndex = 38
        Me.chkReleaseReset.Text = "Release from reset"
        Me.chkReleaseReset.UseVisualStyleBackColor = True
        '
        'btnReleaseReset
        '
        Me.btnReleaseReset.Location = New System.Drawing.Point(168, 242)
        Me.btnReleaseReset.Name = "btnReleaseReset"
        Me.btnReleaseReset.Size = New System.Drawing.Size(25, 23)
        Me.btnReleaseReset.TabIndex = 39
        Me.btnReleaseReset.Text = "R"
        Me.btnReleaseReset.UseVisualStyleBackColor = True
        '
        'btnHoldReset
        '
        Me.btnHoldReset.Location = New System.Drawing.Point(168, 264)
        Me.btnHoldReset.Name = "btnHoldReset"
        Me.btnHoldReset.Size = New System.Drawing.Size(25, 23)
        Me.btnHoldReset.TabIndex = 40
        Me.btnHoldReset.Text = "H"
        Me.btnHoldReset.UseVisualStyleBackColor = True
        '
        'chkHoldInReset
        '
        Me.chkHoldInReset.AutoSize = True
        Me.chkHoldInReset.Location = New System.Drawing.Point(6, 268)
        Me.chkHoldInReset.Name = "chkHoldInReset"
        Me.chkHoldInReset.Size = New System.Drawing.Size(85, 17)
        Me.chkHoldInReset.TabIndex = 41
        Me.chkHoldInReset.Text = "Hold in reset"
        Me.chkHoldInReset.UseVisualStyleBackColor = True
        '
        'PicControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkHoldInReset)
        Me.Controls.Add(Me.btnHoldReset)
        Me.Controls.Add(Me.btnReleaseReset)
        Me.Controls.Add(Me.chkReleaseReset)
        Me.Controls.Add(Me.chkBatchMode)
        Me.Controls.Add(Me.chkEraseBeforeProgramming)
        Me.Controls.Add(Me.lblCustomPic)
        Me.Controls.Add(Me.txtCusomPic)
        Me.Controls.Add(Me.chk5VPower)
        Me.Controls.Add(Me.lblUtilityMessage)
        Me.Controls.Add(Me.cboTools)
        Me.Controls.Add(Me.lblTool)
        Me.Controls.Add(Me.btnReadInfo)
        Me.Controls.Add(Me.btnRead)
        Me.Controls.Add(Me.btnVerify)
        Me.Controls.Add(Me.btnErase)
        Me.Controls.Add(Me.lnkProduct)
        Me.Controls.Add(Me.lnkDownloadUtility)
        Me.Controls.Add(Me.lblProgram)
        Me.Controls.Add(Me.btnProgram)
        Me.Controls.Add(Me.txtUtilityPath)
        Me.Controls.Add(Me.lblUtilityPath)
        Me.Controls.Add(Me.btnOpenUtility)
        Me.Controls.Add(Me.txtHexFile)
        Me.Controls.Add(Me.lblHexFile)
        Me.Controls.Add(Me.btnOpenHexFile)
        Me.Name = "PicControl"
        Me.Size = New System.Drawing.Size(200, 567)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lnkDownloadUtility As System.Windows.Forms.LinkLabel
    Friend WithEvents lblProgram As System.Windows.Forms.Label
    Friend WithEvents btnProgram As System.Windows.Forms.Button
    Friend WithEvents txtUtilityPath As System.Windows.Forms.TextBox
    Friend WithEvents lblUtilityPath As System.Windows.Forms.Label
    Friend WithEvents btnOpenUtility As System.Windows.Forms.Button
    Friend WithEvents txtHexFile As System.Windows.Forms.TextBox
    Friend WithEvents lblHexFile As System.Windows.Forms.Label
    Friend WithEvents btnOpenHexFile As System.Windows.Forms.Button
    Friend WithEvents btnErase As System.Windows.Forms.Button
    Friend WithEvents btnVerify As System.Windows.Forms.Button
    Friend WithEvents btnRead As System.Windows.Forms.Button
    Friend WithEvents btnReadInfo As System.Windows.Forms.Button
    Friend WithEvents lblTool As System.Windows.Forms.Label
    Friend WithEvents cboTools As System.Windows.Forms.ComboBox
    Friend WithEvents lnkProduct As System.Windows.Forms.LinkLabel
    Friend WithEvents lblUtilityMessage As System.Windows.Forms.Label
    Friend WithEvents chk5VPower As System.Windows.Forms.CheckBox
    Friend WithEvents txtCusomPic As System.Windows.Forms.TextBox
    Friend WithEvents lblCustomPic As System.Windows.Forms.Label
    Friend WithEvents chkEraseBeforeProgramming As System.Windows.Forms.CheckBox
    Friend WithEvents chkBatchMode As System.Windows.Forms.CheckBox
    Friend WithEvents chkReleaseReset As System.Windows.Forms.CheckBox
    Friend WithEvents btnReleaseReset As System.Windows.Forms.Button
    Friend WithEvents btnHoldReset As System.Windows.Forms.Button
    Friend WithEvents chkHoldInReset As System.Windows.Forms.CheckBox

End Class
