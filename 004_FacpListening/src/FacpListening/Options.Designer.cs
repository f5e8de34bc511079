namespace FacpListening
{
    partial class Options
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tblOptions = new System.Windows.Forms.TableLayoutPanel();
            this.tabControl1 = new ELLARIO.Utility.WinForms.UnTabControl();
            this.tabOptions = new System.Windows.Forms.TabPage();
            this.btnPlayTroubleSound = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.cboTroubleSound = new System.Windows.Forms.ComboBox();
            this.lblConnectionType = new System.Windows.Forms.Label();
            this.btnClose = new System.Windows.Forms.Button();
            this.btnPlayAlarmSound = new System.Windows.Forms.Button();
            this.lblAlarmSound = new System.Windows.Forms.Label();
            this.cboAlarmSound = new System.Windows.Forms.ComboBox();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.tblOptions.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.tabOptions.SuspendLayout();
            this.SuspendLayout();
            // 
            // tblOptions
            // 
            this.tblOptions.ColumnCount = 1;
            this.tblOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tblOptions.Controls.Add(this.tabControl1, 0, 0);
            this.tblOptions.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tblOptions.Location = new System.Drawing.Point(0, 0);
            this.tblOptions.Name = "tblOptions";
            this.tblOptions.RowCount = 1;
            this.tblOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tblOptions.Size = new System.Drawing.Size(500, 400);
            this.tblOptions.TabIndex = 0;
            // 
            // tabControl1
            // 
            this.tabControl1.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.tabControl1.Controls.Add(this.tabOptions);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Location = new System.Drawing.Point(50, 50);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(400, 300);
            this.tabControl1.TabIndex = 0;
            // 
            // tabOptions
            // 
            this.tabOptions.BackColor = System.Drawing.SystemColors.Control;
            this.tabOptions.Controls.Add(this.btnPlayTroubleSound);
            this.tabOptions.Controls.Add(this.label1);
            this.tabOptions.Controls.Add(this.cboTroubleSound);
            this.tabOptions.Controls.Add(this.lblConnectionType);
            this.tabOptions.Controls.Add(this.btnClose);
            this.tabOptions.Controls.Add(this.btnPlayAlarmSound);
            this.tabOptions.Controls.Add(this.lblAlarmSound);
            this.tabOptions.Controls.Add(this.cboAlarmSound);
            this.tabOptions.Location = new System.Drawing.Point(0, 0);
            this.tabOptions.Name = "tabOptions";
            this.tabOptions.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptions.Size = new System.Drawing.Size(400, 300);
            this.tabOptions.TabIndex = 0;
            this.tabOptions.Text = "tabPage1";
            // 
            // btnPlayTroubleSound
            // 
            this.btnPlayTroubleSound.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPlayTroubleSound.FlatAppearance.BorderSize = 0;
            this.btnPlayTroubleSound.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPlayTroubleSound.Location = new System.Drawing.Point(341, 134);
            this.btnPlayTroubleSound.Name = "btnPlayTroubleSound";
            this.btnPlayTroubleSound.Size = new System.Drawing.Size(34, 34);
            this.btnPlayTroubleSound.TabIndex = 7;
            this.btnPlayTroubleSound.Text = "Play";
            this.btnPlayTroubleSound.UseVisualStyleBackColor = true;
            this.btnPlayTroubleSound.Click += new System.EventHandler(this.btnPlayTroubleSound_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(7, 123);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(126, 13);
            this.label1.TabIndex = 6;
            this.label1.Text = "Sound to play on Trouble";
            // 
            // cboTroubleSound
            // 
            this.cboTroubleSound.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.cboTroubleSound.FormattingEnabled = true;
            this.cboTroubleSound.Location = new System.Drawing.Point(7, 142);
            this.cboTroubleSound.Name = "cboTroubleSound";
            this.cboTroubleSound.Size = new System.Drawing.Size(328, 21);
            this.cboTroubleSound.TabIndex = 5;
            this.cboTroubleSound.DropDown += new System.EventHandler(this.cbo_DropDown);
            this.cboTroubleSound.SelectedIndexChanged += new System.EventHandler(this.cbo_SelectionChangeCommitted);
            this.cboTroubleSound.TextChanged += new System.EventHandler(this.cbo_TextChanged);
            // 
            // lblConnectionType
            // 
            this.lblConnectionType.AutoSize = true;
            this.lblConnectionType.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblConnectionType.Location = new System.Drawing.Point(6, 3);
            this.lblConnectionType.Name = "lblConnectionType";
            this.lblConnectionType.Size = new System.Drawing.Size(64, 20);
            this.lblConnectionType.TabIndex = 4;
            this.lblConnectionType.Text = "Options";
            // 
            // btnClose
            // 
            this.btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClose.Location = new System.Drawing.Point(319, 239);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 3;
            this.btnClose.Text = "Back";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btnPlayAlarmSound
            // 
            this.btnPlayAlarmSound.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPlayAlarmSound.FlatAppearance.BorderSize = 0;
            this.btnPlayAlarmSound.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPlayAlarmSound.Location = new System.Drawing.Point(341, 70);
            this.btnPlayAlarmSound.Name = "btnPlayAlarmSound";
            this.btnPlayAlarmSound.Size = new System.Drawing.Size(34, 34);
            this.btnPlayAlarmSound.TabIndex = 2;
            this.btnPlayAlarmSound.Text = "Play";
            this.btnPlayAlarmSound.UseVisualStyleBackColor = true;
            this.btnPlayAlarmSound.Click += new System.EventHandler(this.btnPlayAlarmSound_Click);
            // 
            // lblAlarmSound
            // 
            this.lblAlarmSound.AutoSize = true;
            this.lblAlarmSound.Location = new System.Drawing.Point(7, 59);
            this.lblAlarmSound.Name = "lblAlarmSound";
            this.lblAlarmSound.Size = new System.Drawing.Size(116, 13);
            this.lblAlarmSound.TabIndex = 1;
            this.lblAlarmSound.Text = "Sound to play on Alarm";
            // 
            // cboAlarmSound
            // 
            this.cboAlarmSound.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.cboAlarmSound.FormattingEnabled = true;
            this.cboAlarmSound.Location = new System.Drawing.Point(7, 78);
            this.cboAlarmSound.Name = "cboAlarmSound";
            this.cboAlarmSound.Size = new System.Drawing.Size(328, 21);
            this.cboAlarmSound.TabIndex = 0;
            this.cboAlarmSound.DropDown += new System.EventHandler(this.cbo_DropDown);
            this.cboAlarmSound.SelectionChangeCommitted += new System.EventHandler(this.cbo_SelectionChangeCommitted);
            this.cboAlarmSound.TextChanged += new System.EventHandler(this.cbo_TextChanged);
            // 
            // tabPage2
            // 
            this.tabPage2.Location = new System.Drawing.Point(0, 0);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(400, 300);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "tabPage2";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // Options
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tblOptions);
            this.Name = "Options";
            this.Size = new System.Drawing.Size(500, 400);
            this.Leave += new System.EventHandler(this.Options_Leave);
            this.tblOptions.ResumeLayout(false);
            this.tabControl1.ResumeLayout(false);
            this.tabOptions.ResumeLayout(false);
            this.tabOptions.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tblOptions;
        private ELLARIO.Utility.WinForms.UnTabControl tabControl1;
        private System.Windows.Forms.TabPage tabOptions;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.Label lblAlarmSound;
        private System.Windows.Forms.ComboBox cboAlarmSound;
        private System.Windows.Forms.Button btnPlayAlarmSound;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Label lblConnectionType;
        private System.Windows.Forms.Button btnPlayTroubleSound;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cboTroubleSound;

    }
}
