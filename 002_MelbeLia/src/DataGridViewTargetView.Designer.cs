namespace MelbeLia
{
    partial class DataGridViewTargetView
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        internal System.Windows.Forms.DataGridView dgv;
        internal System.Windows.Forms.TextBox txt;
        internal System.Windows.Forms.BindingSource bnd;
        internal System.Windows.Forms.SplitContainer SplitContainer1;
        internal System.Windows.Forms.ToolStrip WinFormsToolBar1;
        internal System.Windows.Forms.ToolStripContainer ToolStripContainer1;
        internal System.Windows.Forms.ToolStripDropDownButton mnuLevelFilters;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Fatal;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Error;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Warn;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Info;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Debug;
        internal System.Windows.Forms.ToolStripMenuItem mnuLevelFilter_Trace;
        internal System.Windows.Forms.ToolStripButton mnuExport;
        internal System.Windows.Forms.ToolStripButton mnuEmail;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DataGridViewTargetView));
            this.dgv = new System.Windows.Forms.DataGridView();
            this.txt = new System.Windows.Forms.TextBox();
            this.bnd = new System.Windows.Forms.BindingSource(this.components);
            this.SplitContainer1 = new System.Windows.Forms.SplitContainer();
            this.WinFormsToolBar1 = new System.Windows.Forms.ToolStrip();
            this.mnuEmail = new System.Windows.Forms.ToolStripButton();
            this.mnuExport = new System.Windows.Forms.ToolStripButton();
            this.mnuLevelFilters = new System.Windows.Forms.ToolStripDropDownButton();
            this.mnuLevelFilter_Fatal = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLevelFilter_Error = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLevelFilter_Warn = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLevelFilter_Info = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLevelFilter_Debug = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLevelFilter_Trace = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripContainer1 = new System.Windows.Forms.ToolStripContainer();
            ((System.ComponentModel.ISupportInitialize)(this.dgv)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bnd)).BeginInit();
            this.SplitContainer1.Panel1.SuspendLayout();
            this.SplitContainer1.Panel2.SuspendLayout();
            this.SplitContainer1.SuspendLayout();
            this.WinFormsToolBar1.SuspendLayout();
            this.ToolStripContainer1.ContentPanel.SuspendLayout();
            this.ToolStripContainer1.TopToolStripPanel.SuspendLayout();
            this.ToolStripContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // dgv
            // 
            this.dgv.AllowUserToAddRows = false;
            this.dgv.AllowUserToDeleteRows = false;
            this.dgv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgv.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgv.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgv.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgv.Location = new System.Drawing.Point(0, 0);
            this.dgv.Name = "dgv";
            this.dgv.Size = new System.Drawing.Size(375, 109);
            this.dgv.TabIndex = 0;
            this.dgv.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dgv_CellFormatting);
            this.dgv.RowsAdded += new System.Windows.Forms.DataGridViewRowsAddedEventHandler(this.dgv_RowsAdded);
            this.dgv.SelectionChanged += new System.EventHandler(this.dgv_SelectionChanged);
            // 
            // txt
            // 
            this.txt.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txt.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txt.Location = new System.Drawing.Point(0, 0);
            this.txt.Multiline = true;
            this.txt.Name = "txt";
            this.txt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txt.Size = new System.Drawing.Size(375, 108);
            this.txt.TabIndex = 1;
            // 
            // SplitContainer1
            // 
            this.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer1.Location = new System.Drawing.Point(0, 0);
            this.SplitContainer1.Name = "SplitContainer1";
            this.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // SplitContainer1.Panel1
            // 
            this.SplitContainer1.Panel1.Controls.Add(this.dgv);
            // 
            // SplitContainer1.Panel2
            // 
            this.SplitContainer1.Panel2.Controls.Add(this.txt);
            this.SplitContainer1.Size = new System.Drawing.Size(375, 221);
            this.SplitContainer1.SplitterDistance = 109;
            this.SplitContainer1.TabIndex = 2;
            // 
            // WinFormsToolBar1
            // 
            this.WinFormsToolBar1.Dock = System.Windows.Forms.DockStyle.None;
            this.WinFormsToolBar1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuEmail,
            this.mnuExport,
            this.mnuLevelFilters});
            this.WinFormsToolBar1.Location = new System.Drawing.Point(3, 0);
            this.WinFormsToolBar1.Name = "WinFormsToolBar1";
            this.WinFormsToolBar1.Size = new System.Drawing.Size(174, 25);
            this.WinFormsToolBar1.TabIndex = 1;
            this.WinFormsToolBar1.Text = "WinFormsToolBar1";
            // 
            // mnuEmail
            // 
            this.mnuEmail.Image = global::MelbeLia.IconResources.tbrEmail_16;
            this.mnuEmail.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.mnuEmail.Name = "mnuEmail";
            this.mnuEmail.Size = new System.Drawing.Size(56, 22);
            this.mnuEmail.Text = "Email";
            this.mnuEmail.Click += new System.EventHandler(this.mnuEmail_Click);
            // 
            // mnuExport
            // 
            this.mnuExport.Image = global::MelbeLia.IconResources.tbrSave_16;
            this.mnuExport.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.mnuExport.Name = "mnuExport";
            this.mnuExport.Size = new System.Drawing.Size(60, 22);
            this.mnuExport.Text = "Export";
            this.mnuExport.Click += new System.EventHandler(this.mnuSave_Click);
            // 
            // mnuLevelFilters
            // 
            this.mnuLevelFilters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuLevelFilters.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuLevelFilter_Fatal,
            this.mnuLevelFilter_Error,
            this.mnuLevelFilter_Warn,
            this.mnuLevelFilter_Info,
            this.mnuLevelFilter_Debug,
            this.mnuLevelFilter_Trace});
            this.mnuLevelFilters.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.mnuLevelFilters.Name = "mnuLevelFilters";
            this.mnuLevelFilters.Size = new System.Drawing.Size(46, 22);
            this.mnuLevelFilters.Text = "Filter";
            // 
            // mnuLevelFilter_Fatal
            // 
            this.mnuLevelFilter_Fatal.Checked = true;
            this.mnuLevelFilter_Fatal.CheckOnClick = true;
            this.mnuLevelFilter_Fatal.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mnuLevelFilter_Fatal.Name = "mnuLevelFilter_Fatal";
            this.mnuLevelFilter_Fatal.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Fatal.Text = "Fatal";
            this.mnuLevelFilter_Fatal.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // mnuLevelFilter_Error
            // 
            this.mnuLevelFilter_Error.Checked = true;
            this.mnuLevelFilter_Error.CheckOnClick = true;
            this.mnuLevelFilter_Error.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mnuLevelFilter_Error.Name = "mnuLevelFilter_Error";
            this.mnuLevelFilter_Error.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Error.Text = "Error";
            this.mnuLevelFilter_Error.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // mnuLevelFilter_Warn
            // 
            this.mnuLevelFilter_Warn.Checked = true;
            this.mnuLevelFilter_Warn.CheckOnClick = true;
            this.mnuLevelFilter_Warn.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mnuLevelFilter_Warn.Name = "mnuLevelFilter_Warn";
            this.mnuLevelFilter_Warn.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Warn.Text = "Warn";
            this.mnuLevelFilter_Warn.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // mnuLevelFilter_Info
            // 
            this.mnuLevelFilter_Info.Checked = true;
            this.mnuLevelFilter_Info.CheckOnClick = true;
            this.mnuLevelFilter_Info.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mnuLevelFilter_Info.Name = "mnuLevelFilter_Info";
            this.mnuLevelFilter_Info.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Info.Text = "Info";
            this.mnuLevelFilter_Info.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // mnuLevelFilter_Debug
            // 
            this.mnuLevelFilter_Debug.CheckOnClick = true;
            this.mnuLevelFilter_Debug.Name = "mnuLevelFilter_Debug";
            this.mnuLevelFilter_Debug.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Debug.Text = "Debug";
            this.mnuLevelFilter_Debug.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // mnuLevelFilter_Trace
            // 
            this.mnuLevelFilter_Trace.CheckOnClick = true;
            this.mnuLevelFilter_Trace.Name = "mnuLevelFilter_Trace";
            this.mnuLevelFilter_Trace.Size = new System.Drawing.Size(152, 22);
            this.mnuLevelFilter_Trace.Text = "Trace";
            this.mnuLevelFilter_Trace.Click += new System.EventHandler(this.LevelFilter_OnClick);
            // 
            // ToolStripContainer1
            // 
            this.ToolStripContainer1.ContentPanel.AutoScroll = true;
            this.ToolStripContainer1.ContentPanel.Controls.Add(this.SplitContainer1);
            this.ToolStripContainer1.ContentPanel.Size = new System.Drawing.Size(375, 221);
            this.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ToolStripContainer1.Location = new System.Drawing.Point(0, 0);
            this.ToolStripContainer1.Name = "ToolStripContainer1";
            this.ToolStripContainer1.Size = new System.Drawing.Size(375, 246);
            this.ToolStripContainer1.TabIndex = 3;
            this.ToolStripContainer1.Text = "ToolStripContainer1";
            // 
            // ToolStripContainer1.TopToolStripPanel
            // 
            this.ToolStripContainer1.TopToolStripPanel.Controls.Add(this.WinFormsToolBar1);
            // 
            // DataGridViewTargetView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(375, 246);
            this.Controls.Add(this.ToolStripContainer1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "DataGridViewTargetView";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DataGridViewTargetView_FormClosing);
            this.Load += new System.EventHandler(this.DataGridViewTargetView_Load);
            this.Shown += new System.EventHandler(this.dgv_Show);
            ((System.ComponentModel.ISupportInitialize)(this.dgv)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bnd)).EndInit();
            this.SplitContainer1.Panel1.ResumeLayout(false);
            this.SplitContainer1.Panel2.ResumeLayout(false);
            this.SplitContainer1.Panel2.PerformLayout();
            this.SplitContainer1.ResumeLayout(false);
            this.WinFormsToolBar1.ResumeLayout(false);
            this.WinFormsToolBar1.PerformLayout();
            this.ToolStripContainer1.ContentPanel.ResumeLayout(false);
            this.ToolStripContainer1.TopToolStripPanel.ResumeLayout(false);
            this.ToolStripContainer1.TopToolStripPanel.PerformLayout();
            this.ToolStripContainer1.ResumeLayout(false);
            this.ToolStripContainer1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
