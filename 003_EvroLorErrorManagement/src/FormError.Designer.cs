namespace EvroLor.ErrorManagement
{
    partial class FormError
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormError));
            this.tlpError = new System.Windows.Forms.TableLayoutPanel();
            this.tlpButtons = new System.Windows.Forms.TableLayoutPanel();
            this.btnDetails = new DevComponents.DotNetBar.ButtonX();
            this.btnContinue = new DevComponents.DotNetBar.ButtonX();
            this.btnClose = new DevComponents.DotNetBar.ButtonX();
            this.btnSend = new DevComponents.DotNetBar.ButtonX();
            this.lblMessage = new DevComponents.DotNetBar.LabelX();
            this.txtDetails = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.tlpError.SuspendLayout();
            this.tlpButtons.SuspendLayout();
            this.SuspendLayout();
            // 
            // tlpError
            // 
            this.tlpError.AutoSize = true;
            this.tlpError.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tlpError.ColumnCount = 2;
            this.tlpError.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpError.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpError.Controls.Add(this.tlpButtons, 1, 0);
            this.tlpError.Controls.Add(this.lblMessage, 0, 0);
            this.tlpError.Controls.Add(this.txtDetails, 0, 1);
            this.tlpError.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpError.Location = new System.Drawing.Point(0, 0);
            this.tlpError.Name = "tlpError";
            this.tlpError.RowCount = 2;
            this.tlpError.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpError.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpError.Size = new System.Drawing.Size(489, 408);
            this.tlpError.TabIndex = 0;
            // 
            // tlpButtons
            // 
            this.tlpButtons.AutoSize = true;
            this.tlpButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tlpButtons.ColumnCount = 1;
            this.tlpButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpButtons.Controls.Add(this.btnDetails, 0, 3);
            this.tlpButtons.Controls.Add(this.btnContinue, 0, 0);
            this.tlpButtons.Controls.Add(this.btnClose, 0, 1);
            this.tlpButtons.Controls.Add(this.btnSend, 0, 2);
            this.tlpButtons.Location = new System.Drawing.Point(385, 3);
            this.tlpButtons.Name = "tlpButtons";
            this.tlpButtons.RowCount = 4;
            this.tlpButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpButtons.Size = new System.Drawing.Size(101, 132);
            this.tlpButtons.TabIndex = 1;
            // 
            // btnDetails
            // 
            this.btnDetails.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnDetails.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.btnDetails.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDetails.Image = global::EvroLor.ErrorManagement.Properties.Resources.ArrowDown;
            this.btnDetails.Location = new System.Drawing.Point(3, 102);
            this.btnDetails.MaximumSize = new System.Drawing.Size(0, 27);
            this.btnDetails.MinimumSize = new System.Drawing.Size(80, 27);
            this.btnDetails.Name = "btnDetails";
            this.btnDetails.Size = new System.Drawing.Size(95, 27);
            this.btnDetails.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
            this.btnDetails.TabIndex = 5;
            this.btnDetails.Text = "Show details";
            this.btnDetails.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnDetails.Click += new System.EventHandler(this.btnDetails_Click);
            // 
            // btnContinue
            // 
            this.btnContinue.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnContinue.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.btnContinue.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnContinue.Image = ((System.Drawing.Image)(resources.GetObject("btnContinue.Image")));
            this.btnContinue.Location = new System.Drawing.Point(3, 3);
            this.btnContinue.MaximumSize = new System.Drawing.Size(0, 27);
            this.btnContinue.MinimumSize = new System.Drawing.Size(80, 27);
            this.btnContinue.Name = "btnContinue";
            this.btnContinue.Size = new System.Drawing.Size(95, 27);
            this.btnContinue.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
            this.btnContinue.TabIndex = 4;
            this.btnContinue.Text = "Continue";
            this.btnContinue.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnContinue.Click += new System.EventHandler(this.btnContinue_Click);
            // 
            // btnClose
            // 
            this.btnClose.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnClose.Image = ((System.Drawing.Image)(resources.GetObject("btnClose.Image")));
            this.btnClose.Location = new System.Drawing.Point(3, 36);
            this.btnClose.MaximumSize = new System.Drawing.Size(0, 27);
            this.btnClose.MinimumSize = new System.Drawing.Size(80, 27);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(95, 27);
            this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
            this.btnClose.TabIndex = 2;
            this.btnClose.Text = "Close";
            this.btnClose.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btnSend
            // 
            this.btnSend.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnSend.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSend.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSend.Image = ((System.Drawing.Image)(resources.GetObject("btnSend.Image")));
            this.btnSend.Location = new System.Drawing.Point(3, 69);
            this.btnSend.MaximumSize = new System.Drawing.Size(0, 27);
            this.btnSend.MinimumSize = new System.Drawing.Size(80, 27);
            this.btnSend.Name = "btnSend";
            this.btnSend.Size = new System.Drawing.Size(95, 27);
            this.btnSend.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
            this.btnSend.TabIndex = 3;
            this.btnSend.Text = "Send";
            this.btnSend.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnSend.Click += new System.EventHandler(this.btnSend_Click);
            // 
            // lblMessage
            // 
            this.lblMessage.AutoSize = true;
            // 
            // 
            // 
            this.lblMessage.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblMessage.Location = new System.Drawing.Point(3, 3);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(90, 39);
            this.lblMessage.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.lblMessage.Symbol = "\uF06A";
            this.lblMessage.SymbolColor = System.Drawing.Color.Red;
            this.lblMessage.SymbolSize = 32F;
            this.lblMessage.TabIndex = 0;
            this.lblMessage.Text = "Message";
            this.lblMessage.WordWrap = true;
            // 
            // txtDetails
            // 
            this.txtDetails.BackColor = System.Drawing.Color.LightSteelBlue;
            // 
            // 
            // 
            this.txtDetails.Border.Class = "TextBoxBorder";
            this.txtDetails.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tlpError.SetColumnSpan(this.txtDetails, 2);
            this.txtDetails.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtDetails.Font = new System.Drawing.Font("Consolas", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtDetails.Location = new System.Drawing.Point(3, 141);
            this.txtDetails.Multiline = true;
            this.txtDetails.Name = "txtDetails";
            this.txtDetails.ReadOnly = true;
            this.txtDetails.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtDetails.Size = new System.Drawing.Size(483, 264);
            this.txtDetails.TabIndex = 2;
            // 
            // FormError
            // 
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(489, 408);
            this.ControlBox = false;
            this.Controls.Add(this.tlpError);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(455, 165);
            this.Name = "FormError";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Failure";
            this.tlpError.ResumeLayout(false);
            this.tlpError.PerformLayout();
            this.tlpButtons.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tlpError;
        private DevComponents.DotNetBar.LabelX lblMessage;
        private System.Windows.Forms.TableLayoutPanel tlpButtons;
        private DevComponents.DotNetBar.ButtonX btnClose;
        private DevComponents.DotNetBar.ButtonX btnDetails;
        private DevComponents.DotNetBar.ButtonX btnContinue;
        private DevComponents.DotNetBar.ButtonX btnSend;
        private DevComponents.DotNetBar.Controls.TextBoxX txtDetails;
    }
}
