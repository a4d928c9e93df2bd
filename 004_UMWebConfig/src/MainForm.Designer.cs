namespace UMWebConfig
{
    partial class MainForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.lineBottom = new System.Windows.Forms.Label();
            this.lineTop = new System.Windows.Forms.Label();
            this.panelHeader = new System.Windows.Forms.Panel();
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblInfo = new System.Windows.Forms.Label();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnDone = new System.Windows.Forms.Button();
            this.pnlDone = new System.Windows.Forms.Panel();
            this.txtFinalInfo = new System.Windows.Forms.TextBox();
            this.label19 = new System.Windows.Forms.Label();
            this.checkStartApplication = new System.Windows.Forms.CheckBox();
            this.btnTestConnection = new System.Windows.Forms.Button();
            this.grpSQLAccount = new System.Windows.Forms.GroupBox();
            this.pictureSqlPW = new System.Windows.Forms.PictureBox();
            this.label18 = new System.Windows.Forms.Label();
            this.txtExistingUser = new System.Windows.Forms.TextBox();
            this.label17 = new System.Windows.Forms.Label();
            this.txtExistingPW = new System.Windows.Forms.TextBox();
            this.checkAuthentication = new System.Windows.Forms.CheckBox();
            this.comboSelectSQL = new System.Windows.Forms.ComboBox();
            this.label16 = new System.Windows.Forms.Label();
            this.label15 = new System.Windows.Forms.Label();
            this.lblSearchingSql = new System.Windows.Forms.Label();
            this.comboSelectDB = new System.Windows.Forms.ComboBox();
            this.pnlSQLSelect = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.panelHeader.SuspendLayout();
            this.pnlDone.SuspendLayout();
            this.grpSQLAccount.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureSqlPW)).BeginInit();
            this.pnlSQLSelect.SuspendLayout();
            this.SuspendLayout();
            // 
            // lineBottom
            // 
            this.lineBottom.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lineBottom.Location = new System.Drawing.Point(0, 311);
            this.lineBottom.Name = "lineBottom";
            this.lineBottom.Size = new System.Drawing.Size(493, 2);
            this.lineBottom.TabIndex = 0;
            // 
            // lineTop
            // 
            this.lineTop.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lineTop.Location = new System.Drawing.Point(0, 59);
            this.lineTop.Margin = new System.Windows.Forms.Padding(0);
            this.lineTop.Name = "lineTop";
            this.lineTop.Size = new System.Drawing.Size(493, 2);
            this.lineTop.TabIndex = 0;
            // 
            // panelHeader
            // 
            this.panelHeader.BackColor = System.Drawing.Color.White;
            this.panelHeader.BackgroundImage = global::UMWebConfig.Properties.Resources.banner;
            this.panelHeader.Controls.Add(this.lblTitle);
            this.panelHeader.Controls.Add(this.lblInfo);
            this.panelHeader.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelHeader.Location = new System.Drawing.Point(0, 0);
            this.panelHeader.Margin = new System.Windows.Forms.Padding(0);
            this.panelHeader.Name = "panelHeader";
            this.panelHeader.Size = new System.Drawing.Size(493, 59);
            this.panelHeader.TabIndex = 0;
            // 
            // lblTitle
            // 
            this.lblTitle.AutoSize = true;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.Location = new System.Drawing.Point(18, 10);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(210, 13);
            this.lblTitle.TabIndex = 0;
            this.lblTitle.Text = "Datenbankverbindung konfigurieren";
            // 
            // lblInfo
            // 
            this.lblInfo.AutoSize = true;
            this.lblInfo.Location = new System.Drawing.Point(33, 32);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(314, 13);
            this.lblInfo.TabIndex = 0;
            this.lblInfo.Text = "Bitte wählen Sie die gewünschten Verbindungseinstellungen aus.";
            // 
            // btnNext
            // 
            this.btnNext.Location = new System.Drawing.Point(322, 323);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(75, 23);
            this.btnNext.TabIndex = 101;
            this.btnNext.Text = "Speichern";
            this.btnNext.UseVisualStyleBackColor = true;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(403, 323);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 102;
            this.btnCancel.Text = "Abbrechen";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnDone
            // 
            this.btnDone.Location = new System.Drawing.Point(403, 322);
            this.btnDone.Name = "btnDone";
            this.btnDone.Size = new System.Drawing.Size(75, 23);
            this.btnDone.TabIndex = 103;
            this.btnDone.Text = "Fertigstellen";
            this.btnDone.UseVisualStyleBackColor = true;
            this.btnDone.Visible = false;
            this.btnDone.Click += new System.EventHandler(this.btnDone_Click);
            // 
            // pnlDone
            // 
            this.pnlDone.Controls.Add(this.txtFinalInfo);
            this.pnlDone.Controls.Add(this.label19);
            this.pnlDone.Controls.Add(this.checkStartApplication);
            this.pnlDone.Location = new System.Drawing.Point(0, 64);
            this.pnlDone.Name = "pnlDone";
            this.pnlDone.Size = new System.Drawing.Size(493, 243);
            this.pnlDone.TabIndex = 7;
            this.pnlDone.Visible = false;
            // 
            // txtFinalInfo
            // 
            this.txtFinalInfo.BackColor = System.Drawing.Color.White;
            this.txtFinalInfo.Location = new System.Drawing.Point(53, 52);
            this.txtFinalInfo.Multiline = true;
            this.txtFinalInfo.Name = "txtFinalInfo";
            this.txtFinalInfo.ReadOnly = true;
            this.txtFinalInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtFinalInfo.Size = new System.Drawing.Size(387, 142);
            this.txtFinalInfo.TabIndex = 74;
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label19.Location = new System.Drawing.Point(50, 25);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(329, 13);
            this.label19.TabIndex = 70;
            this.label19.Text = "Die Datenbankverbindung wurde erfolgreich konfiguriert.";
            // 
            // checkStartApplication
            // 
            this.checkStartApplication.AutoSize = true;
            this.checkStartApplication.Checked = true;
            this.checkStartApplication.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkStartApplication.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkStartApplication.Location = new System.Drawing.Point(53, 210);
            this.checkStartApplication.Name = "checkStartApplication";
            this.checkStartApplication.Size = new System.Drawing.Size(104, 17);
            this.checkStartApplication.TabIndex = 73;
            this.checkStartApplication.Text = "Webseite öffnen";
            this.checkStartApplication.UseVisualStyleBackColor = true;
            // 
            // btnTestConnection
            // 
            this.btnTestConnection.Location = new System.Drawing.Point(12, 323);
            this.btnTestConnection.Name = "btnTestConnection";
            this.btnTestConnection.Size = new System.Drawing.Size(115, 23);
            this.btnTestConnection.TabIndex = 99;
            this.btnTestConnection.Text = "Verbindung testen";
            this.btnTestConnection.UseVisualStyleBackColor = true;
            this.btnTestConnection.Visible = false;
            this.btnTestConnection.Click += new System.EventHandler(this.btnTestConnection_Click);
            // 
            // grpSQLAccount
            // 
            this.grpSQLAccount.Controls.Add(this.pictureSqlPW);
            this.grpSQLAccount.Controls.Add(this.label18);
            this.grpSQLAccount.Controls.Add(this.txtExistingUser);
            this.grpSQLAccount.Controls.Add(this.label17);
            this.grpSQLAccount.Controls.Add(this.txtExistingPW);
            this.grpSQLAccount.Location = new System.Drawing.Point(123, 113);
            this.grpSQLAccount.Name = "grpSQLAccount";
            this.grpSQLAccount.Size = new System.Drawing.Size(317, 81);
            this.grpSQLAccount.TabIndex = 34;
            this.grpSQLAccount.TabStop = false;
            // 
            // pictureSqlPW
            // 
            this.pictureSqlPW.Image = global::UMWebConfig.Properties.Resources.eye;
            this.pictureSqlPW.Location = new System.Drawing.Point(271, 51);
            this.pictureSqlPW.Name = "pictureSqlPW";
            this.pictureSqlPW.Size = new System.Drawing.Size(16, 16);
            this.pictureSqlPW.TabIndex = 47;
            this.pictureSqlPW.TabStop = false;
            this.pictureSqlPW.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureSqlPW_MouseDown);
            this.pictureSqlPW.MouseUp += new System.Windows.Forms.MouseEventHandler(this.pictureSqlPW_MouseUp);
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(12, 22);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(52, 13);
            this.label18.TabIndex = 35;
            this.label18.Text = "Benutzer:";
            // 
            // txtExistingUser
            // 
            this.txtExistingUser.Location = new System.Drawing.Point(111, 19);
            this.txtExistingUser.Name = "txtExistingUser";
            this.txtExistingUser.Size = new System.Drawing.Size(179, 20);
            this.txtExistingUser.TabIndex = 36;
            this.txtExistingUser.Text = "sa";
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(12, 52);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(53, 13);
            this.label17.TabIndex = 37;
            this.label17.Text = "Passwort:";
            // 
            // txtExistingPW
            // 
            this.txtExistingPW.Location = new System.Drawing.Point(111, 49);
            this.txtExistingPW.Name = "txtExistingPW";
            this.txtExistingPW.Size = new System.Drawing.Size(179, 20);
            this.txtExistingPW.TabIndex = 38;
            this.txtExistingPW.Text = "<password>";
            this.txtExistingPW.UseSystemPasswordChar = true;
            // 
            // checkAuthentication
            // 
            this.checkAuthentication.AutoSize = true;
            this.checkAuthentication.Enabled = false;
            this.checkAuthentication.Location = new System.Drawing.Point(123, 93);
            this.checkAuthentication.Name = "checkAuthentication";
            this.checkAuthentication.Size = new System.Drawing.Size(207, 17);
            this.checkAuthentication.TabIndex = 33;
            this.checkAuthentication.Text = "Windows Authentifizierung verwenden";
            this.checkAuthentication.UseVisualStyleBackColor = true;
            this.checkAuthentication.CheckedChanged += new System.EventHandler(this.checkAuthentication_CheckedChanged);
            // 
            // comboSelectSQL
            // 
            this.comboSelectSQL.FormattingEnabled = true;
            this.comboSelectSQL.Location = new System.Drawing.Point(123, 58);
            this.comboSelectSQL.Name = "comboSelectSQL";
            this.comboSelectSQL.Size = new System.Drawing.Size(317, 21);
            this.comboSelectSQL.TabIndex = 32;
            this.comboSelectSQL.DropDown += new System.EventHandler(this.comboSelectSQL_DropDown);
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Location = new System.Drawing.Point(50, 61);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(65, 13);
            this.label16.TabIndex = 31;
            this.label16.Text = "SQL-Server:";
            // 
            // label15
            // 
            this.label15.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label15.Location = new System.Drawing.Point(50, 15);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(428, 34);
            this.label15.TabIndex = 30;
            this.label15.Text = "Wählen Sie hier Ihren Microsoft SQL Server und Ihre UrlaubsManager 4 Datenbank aus";
            // 
            // lblSearchingSql
            // 
            this.lblSearchingSql.AutoSize = true;
            this.lblSearchingSql.BackColor = System.Drawing.Color.White;
            this.lblSearchingSql.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSearchingSql.ForeColor = System.Drawing.Color.Gray;
            this.lblSearchingSql.Location = new System.Drawing.Point(128, 62);
            this.lblSearchingSql.Name = "lblSearchingSql";
            this.lblSearchingSql.Size = new System.Drawing.Size(71, 13);
            this.lblSearchingSql.TabIndex = 39;
            this.lblSearchingSql.Text = "bitte warten...";
            this.lblSearchingSql.Visible = false;
            // 
            // comboSelectDB
            // 
            this.comboSelectDB.FormattingEnabled = true;
            this.comboSelectDB.Location = new System.Drawing.Point(123, 206);
            this.comboSelectDB.Name = "comboSelectDB";
            this.comboSelectDB.Size = new System.Drawing.Size(317, 21);
            this.comboSelectDB.TabIndex = 41;
            this.comboSelectDB.DropDown += new System.EventHandler(this.comboSelectDB_DropDown);
            // 
            // pnlSQLSelect
            // 
            this.pnlSQLSelect.Controls.Add(this.label1);
            this.pnlSQLSelect.Controls.Add(this.comboSelectDB);
            this.pnlSQLSelect.Controls.Add(this.lblSearchingSql);
            this.pnlSQLSelect.Controls.Add(this.label15);
            this.pnlSQLSelect.Controls.Add(this.label16);
            this.pnlSQLSelect.Controls.Add(this.comboSelectSQL);
            this.pnlSQLSelect.Controls.Add(this.checkAuthentication);
            this.pnlSQLSelect.Controls.Add(this.grpSQLAccount);
            this.pnlSQLSelect.Location = new System.Drawing.Point(0, 64);
            this.pnlSQLSelect.Name = "pnlSQLSelect";
            this.pnlSQLSelect.Size = new System.Drawing.Size(493, 243);
            this.pnlSQLSelect.TabIndex = 3;
            this.pnlSQLSelect.Visible = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(50, 209);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(63, 13);
            this.label1.TabIndex = 42;
            this.label1.Text = "Datenbank:";
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(493, 360);
            this.Controls.Add(this.panelHeader);
            this.Controls.Add(this.lineTop);
            this.Controls.Add(this.lineBottom);
            this.Controls.Add(this.btnTestConnection);
            this.Controls.Add(this.btnNext);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnDone);
            this.Controls.Add(this.pnlSQLSelect);
            this.Controls.Add(this.pnlDone);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "EvroLor UrlaubsManager 4 WebApp";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.panelHeader.ResumeLayout(false);
            this.panelHeader.PerformLayout();
            this.pnlDone.ResumeLayout(false);
            this.pnlDone.PerformLayout();
            this.grpSQLAccount.ResumeLayout(false);
            this.grpSQLAccount.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureSqlPW)).EndInit();
            this.pnlSQLSelect.ResumeLayout(false);
            this.pnlSQLSelect.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lineBottom;
        private System.Windows.Forms.Label lineTop;
        private System.Windows.Forms.Panel panelHeader;
        private System.Windows.Forms.Button btnNext;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Label lblInfo;
        private System.Windows.Forms.Button btnDone;
        private System.Windows.Forms.Panel pnlDone;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.CheckBox checkStartApplication;
        private System.Windows.Forms.Button btnTestConnection;
        private System.Windows.Forms.TextBox txtFinalInfo;
        private System.Windows.Forms.GroupBox grpSQLAccount;
        private System.Windows.Forms.PictureBox pictureSqlPW;
        private System.Windows.Forms.Label label18;
        private System.Windows.Forms.TextBox txtExistingUser;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.TextBox txtExistingPW;
        private System.Windows.Forms.CheckBox checkAuthentication;
        private System.Windows.Forms.ComboBox comboSelectSQL;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Label lblSearchingSql;
        private System.Windows.Forms.ComboBox comboSelectDB;
        private System.Windows.Forms.Panel pnlSQLSelect;
        private System.Windows.Forms.Label label1;
    }
}
