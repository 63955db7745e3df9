namespace RalveZo
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tabMain = new System.Windows.Forms.TabControl();
            this.tabStatus = new System.Windows.Forms.TabPage();
            this.dgvStatus = new System.Windows.Forms.DataGridView();
            this.SiteCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.SiteName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.State = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.RecordCount = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ErrorCount = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.LastProcessTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tabSettings = new System.Windows.Forms.TabPage();
            this.lblLogFileName = new System.Windows.Forms.Label();
            this.txtLogFileName = new System.Windows.Forms.TextBox();
            this.lstSites = new System.Windows.Forms.ListBox();
            this.dgvSite = new System.Windows.Forms.DataGridView();
            this.colName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colValue = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.btnAddSite = new RalveZo.BlackButton();
            this.btnRemoveSite = new RalveZo.BlackButton();
            this.btnSave = new RalveZo.BlackButton();
            this.txtLog = new System.Windows.Forms.TextBox();
            this.tabMain.SuspendLayout();
            this.tabStatus.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStatus)).BeginInit();
            this.tabSettings.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSite)).BeginInit();
            this.SuspendLayout();
            // 
            // tabMain
            // 
            this.tabMain.Controls.Add(this.tabStatus);
            this.tabMain.Controls.Add(this.tabSettings);
            this.tabMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabMain.Location = new System.Drawing.Point(0, 0);
            this.tabMain.Name = "tabMain";
            this.tabMain.SelectedIndex = 0;
            this.tabMain.Size = new System.Drawing.Size(720, 355);
            this.tabMain.TabIndex = 0;
            // 
            // tabStatus
            // 
            this.tabStatus.Controls.Add(this.dgvStatus);
            this.tabStatus.Location = new System.Drawing.Point(4, 22);
            this.tabStatus.Name = "tabStatus";
            this.tabStatus.Size = new System.Drawing.Size(712, 329);
            this.tabStatus.TabIndex = 0;
            this.tabStatus.Text = "Status";
            // 
            // dgvStatus
            // 
            this.dgvStatus.AllowUserToAddRows = false;
            this.dgvStatus.AllowUserToDeleteRows = false;
            this.dgvStatus.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvStatus.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.SiteCode,
            this.SiteName,
            this.State,
            this.RecordCount,
            this.ErrorCount,
            this.LastProcessTime});
            this.dgvStatus.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvStatus.Location = new System.Drawing.Point(0, 0);
            this.dgvStatus.Name = "dgvStatus";
            this.dgvStatus.ReadOnly = true;
            this.dgvStatus.RowHeadersVisible = false;
            this.dgvStatus.Size = new System.Drawing.Size(712, 329);
            this.dgvStatus.TabIndex = 0;
            // 
            // SiteCode
            // 
            this.SiteCode.HeaderText = "Site Code";
            this.SiteCode.Name = "SiteCode";
            // 
            // SiteName
            // 
            this.SiteName.HeaderText = "Site Name";
            this.SiteName.Name = "SiteName";
            // 
            // State
            // 
            this.State.FillWeight = 200F;
            this.State.HeaderText = "State";
            this.State.Name = "State";
            // 
            // RecordCount
            // 
            this.RecordCount.HeaderText = "Records";
            this.RecordCount.Name = "RecordCount";
            // 
            // ErrorCount
            // 
            this.ErrorCount.HeaderText = "Errors";
            this.ErrorCount.Name = "ErrorCount";
            // 
            // LastProcessTime
            // 
            this.LastProcessTime.FillWeight = 150F;
            this.LastProcessTime.HeaderText = "Last Process Time";
            this.LastProcessTime.Name = "LastProcessTime";
            // 
            // tabSettings
            // 
            this.tabSettings.Controls.Add(this.lblLogFileName);
            this.tabSettings.Controls.Add(this.txtLogFileName);
            this.tabSettings.Controls.Add(this.lstSites);
            this.tabSettings.Controls.Add(this.dgvSite);
            this.tabSettings.Controls.Add(this.btnAddSite);
            this.tabSettings.Controls.Add(this.btnRemoveSite);
            this.tabSettings.Controls.Add(this.btnSave);
            this.tabSettings.Location = new System.Drawing.Point(4, 22);
            this.tabSettings.Name = "tabSettings";
            this.tabSettings.Size = new System.Drawing.Size(712, 329);
            this.tabSettings.TabIndex = 1;
            this.tabSettings.Text = "Settings";
            // 
            // lblLogFileName
            // 
            this.lblLogFileName.AutoSize = true;
            this.lblLogFileName.Location = new System.Drawing.Point(8, 11);
            this.lblLogFileName.Name = "lblLogFileName";
            this.lblLogFileName.Text = "Log file name";
            // 
            // txtLogFileName
            // 
            this.txtLogFileName.Location = new System.Drawing.Point(100, 8);
            this.txtLogFileName.Name = "txtLogFileName";
            this.txtLogFileName.Size = new System.Drawing.Size(250, 20);
            this.txtLogFileName.TabIndex = 0;
            this.txtLogFileName.TextChanged += new System.EventHandler(this.txtLogFileName_TextChanged);
            // 
            // lstSites
            // 
            this.lstSites.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.lstSites.DisplayMember = "SiteName";
            this.lstSites.IntegralHeight = false;
            this.lstSites.Location = new System.Drawing.Point(8, 38);
            this.lstSites.Name = "lstSites";
            this.lstSites.Size = new System.Drawing.Size(180, 242);
            this.lstSites.TabIndex = 1;
            this.lstSites.SelectedIndexChanged += new System.EventHandler(this.lstSites_SelectedIndexChanged);
            // 
            // dgvSite
            // 
            this.dgvSite.AllowUserToAddRows = false;
            this.dgvSite.AllowUserToDeleteRows = false;
            this.dgvSite.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvSite.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvSite.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colName,
            this.colValue});
            this.dgvSite.Location = new System.Drawing.Point(196, 38);
            this.dgvSite.Name = "dgvSite";
            this.dgvSite.RowHeadersVisible = false;
            this.dgvSite.Size = new System.Drawing.Size(508, 242);
            this.dgvSite.TabIndex = 2;
            this.dgvSite.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dgvSite_CellFormatting);
            this.dgvSite.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSite_CellValueChanged);
            this.dgvSite.CurrentCellDirtyStateChanged += new System.EventHandler(this.dgvSite_CurrentCellDirtyStateChanged);
            this.dgvSite.EditingControlShowing += new System.Windows.Forms.DataGridViewEditingControlShowingEventHandler(this.dgvSite_EditingControlShowing);
            // 
            // colName
            // 
            this.colName.HeaderText = "Setting";
            this.colName.Name = "colName";
            this.colName.ReadOnly = true;
            // 
            // colValue
            // 
            this.colValue.FillWeight = 200F;
            this.colValue.HeaderText = "Value";
            this.colValue.Name = "colValue";
            // 
            // btnAddSite
            // 
            this.btnAddSite.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnAddSite.Location = new System.Drawing.Point(8, 290);
            this.btnAddSite.Name = "btnAddSite";
            this.btnAddSite.Size = new System.Drawing.Size(86, 30);
            this.btnAddSite.TabIndex = 3;
            this.btnAddSite.Text = "Add site";
            this.btnAddSite.Click += new System.EventHandler(this.btnAddSite_Click);
            // 
            // btnRemoveSite
            // 
            this.btnRemoveSite.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnRemoveSite.Location = new System.Drawing.Point(102, 290);
            this.btnRemoveSite.Name = "btnRemoveSite";
            this.btnRemoveSite.Size = new System.Drawing.Size(86, 30);
            this.btnRemoveSite.TabIndex = 4;
            this.btnRemoveSite.Text = "Remove site";
            this.btnRemoveSite.Click += new System.EventHandler(this.btnRemoveSite_Click);
            // 
            // btnSave
            // 
            this.btnSave.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSave.Location = new System.Drawing.Point(618, 290);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(86, 30);
            this.btnSave.TabIndex = 5;
            this.btnSave.Text = "Save";
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            // 
            // txtLog
            // 
            this.txtLog.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.txtLog.Location = new System.Drawing.Point(0, 355);
            this.txtLog.Multiline = true;
            this.txtLog.Name = "txtLog";
            this.txtLog.ReadOnly = true;
            this.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtLog.Size = new System.Drawing.Size(720, 145);
            this.txtLog.TabIndex = 1;
            // 
            // Form1
            // 
            this.ClientSize = new System.Drawing.Size(720, 500);
            this.Controls.Add(this.tabMain);
            this.Controls.Add(this.txtLog);
            this.Name = "Form1";
            this.Text = "Form1";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.tabMain.ResumeLayout(false);
            this.tabStatus.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvStatus)).EndInit();
            this.tabSettings.ResumeLayout(false);
            this.tabSettings.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSite)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TabControl tabMain;
        private System.Windows.Forms.TabPage tabStatus;
        private System.Windows.Forms.DataGridView dgvStatus;
        private System.Windows.Forms.DataGridViewTextBoxColumn SiteCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn SiteName;
        private System.Windows.Forms.DataGridViewTextBoxColumn State;
        private System.Windows.Forms.DataGridViewTextBoxColumn RecordCount;
        private System.Windows.Forms.DataGridViewTextBoxColumn ErrorCount;
        private System.Windows.Forms.DataGridViewTextBoxColumn LastProcessTime;
        private System.Windows.Forms.TabPage tabSettings;
        private System.Windows.Forms.Label lblLogFileName;
        private System.Windows.Forms.TextBox txtLogFileName;
        private System.Windows.Forms.ListBox lstSites;
        private System.Windows.Forms.DataGridView dgvSite;
        private System.Windows.Forms.DataGridViewTextBoxColumn colName;
        private System.Windows.Forms.DataGridViewTextBoxColumn colValue;
        private RalveZo.BlackButton btnAddSite;
        private RalveZo.BlackButton btnRemoveSite;
        private RalveZo.BlackButton btnSave;
        private System.Windows.Forms.TextBox txtLog;
    }
}
