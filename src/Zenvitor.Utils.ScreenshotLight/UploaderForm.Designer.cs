namespace Zenvitor.Utils.ScreenshotLight
{
    partial class UploaderForm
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

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UploaderForm));
            this.txtTitle = new System.Windows.Forms.TextBox();
            this.lblPublic = new System.Windows.Forms.Label();
            this.lblPassword = new System.Windows.Forms.Label();
            this.btnHelp = new Zenvitor.Utils.ScreenshotLight.Controls.ImageButton();
            this.picPreview = new System.Windows.Forms.PictureBox();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.switchCtrl = new Zenvitor.Utils.ScreenshotLight.Controls.SwitchCtrl();
            this.btnUpload = new Zenvitor.Utils.ScreenshotLight.Controls.FlatButton();
            this.pnlTitle = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.picPreview)).BeginInit();
            this.pnlTitle.SuspendLayout();
            this.SuspendLayout();
            // 
            // txtTitle
            // 
            this.txtTitle.BackColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.txtTitle.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtTitle.ForeColor = System.Drawing.Color.White;
            this.txtTitle.Location = new System.Drawing.Point(4, 10);
            this.txtTitle.MaxLength = 140;
            this.txtTitle.Multiline = true;
            this.txtTitle.Name = "txtTitle";
            this.txtTitle.Size = new System.Drawing.Size(218, 82);
            this.txtTitle.TabIndex = 1;
            this.txtTitle.TabStop = false;
            // 
            // lblPublic
            // 
            this.lblPublic.AutoSize = true;
            this.lblPublic.ForeColor = System.Drawing.Color.FromArgb(170, 170, 170);
            this.lblPublic.Location = new System.Drawing.Point(241, 176);
            this.lblPublic.Name = "lblPublic";
            this.lblPublic.Size = new System.Drawing.Size(41, 12);
            this.lblPublic.TabIndex = 2;
            this.lblPublic.Text = "Public";
            // 
            // lblPassword
            // 
            this.lblPassword.AutoSize = true;
            this.lblPassword.ForeColor = System.Drawing.Color.FromArgb(170, 170, 170);
            this.lblPassword.Location = new System.Drawing.Point(241, 208);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(53, 12);
            this.lblPassword.TabIndex = 3;
            this.lblPassword.Text = "Password";
            this.lblPassword.Visible = false;
            // 
            // btnHelp
            // 
            this.btnHelp.Cursor = System.Windows.Forms.Cursors.Default;
            this.btnHelp.ImageDown = null;
            this.btnHelp.ImageHover = null;
            this.btnHelp.ImageNormal = null;
            this.btnHelp.Location = new System.Drawing.Point(290, 176);
            this.btnHelp.Name = "btnHelp";
            this.btnHelp.Size = new System.Drawing.Size(18, 18);
            this.btnHelp.TabIndex = 4;
            // 
            // picPreview
            // 
            this.picPreview.Location = new System.Drawing.Point(30, 60);
            this.picPreview.Name = "picPreview";
            this.picPreview.Size = new System.Drawing.Size(180, 228);
            this.picPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picPreview.TabIndex = 0;
            this.picPreview.TabStop = false;
            // 
            // txtPassword
            // 
            this.txtPassword.BackColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtPassword.ForeColor = System.Drawing.Color.White;
            this.txtPassword.Location = new System.Drawing.Point(319, 208);
            this.txtPassword.MaxLength = 100;
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(150, 14);
            this.txtPassword.TabIndex = 5;
            this.txtPassword.TabStop = false;
            this.txtPassword.Visible = false;
            // 
            // switchCtrl
            // 
            this.switchCtrl.IsOn = false;
            this.switchCtrl.Location = new System.Drawing.Point(314, 176);
            this.switchCtrl.Name = "switchCtrl";
            this.switchCtrl.Size = new System.Drawing.Size(72, 20);
            this.switchCtrl.TabIndex = 6;
            this.switchCtrl.IsOnChanged += new System.EventHandler(this.switchCtrl_IsOnChanged);
            // 
            // btnUpload
            // 
            this.btnUpload.Location = new System.Drawing.Point(243, 252);
            this.btnUpload.Name = "btnUpload";
            this.btnUpload.Size = new System.Drawing.Size(226, 36);
            this.btnUpload.TabIndex = 7;
            this.btnUpload.TextStr = "Upload";
            this.btnUpload.Click += new System.EventHandler(this.btnUpload_Click);
            // 
            // pnlTitle
            // 
            this.pnlTitle.BackColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.pnlTitle.Controls.Add(this.txtTitle);
            this.pnlTitle.Location = new System.Drawing.Point(243, 60);
            this.pnlTitle.Name = "pnlTitle";
            this.pnlTitle.Padding = new System.Windows.Forms.Padding(4, 10, 4, 4);
            this.pnlTitle.Size = new System.Drawing.Size(226, 96);
            this.pnlTitle.TabIndex = 8;
            this.pnlTitle.Paint += new System.Windows.Forms.PaintEventHandler(this.pnlTitle_Paint);
            // 
            // UploaderForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.Color.FromArgb(34, 34, 34);
            this.ClientSize = new System.Drawing.Size(500, 330);
            this.Controls.Add(this.pnlTitle);
            this.Controls.Add(this.btnUpload);
            this.Controls.Add(this.switchCtrl);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.btnHelp);
            this.Controls.Add(this.lblPassword);
            this.Controls.Add(this.lblPublic);
            this.Controls.Add(this.picPreview);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "UploaderForm";
            this.Text = "Upload";
            ((System.ComponentModel.ISupportInitialize)(this.picPreview)).EndInit();
            this.pnlTitle.ResumeLayout(false);
            this.pnlTitle.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.PictureBox picPreview;
        private System.Windows.Forms.TextBox txtTitle;
        private System.Windows.Forms.Label lblPublic;
        private System.Windows.Forms.Label lblPassword;
        private Zenvitor.Utils.ScreenshotLight.Controls.ImageButton btnHelp;
        private System.Windows.Forms.TextBox txtPassword;
        private Zenvitor.Utils.ScreenshotLight.Controls.SwitchCtrl switchCtrl;
        private Zenvitor.Utils.ScreenshotLight.Controls.FlatButton btnUpload;
        private System.Windows.Forms.Panel pnlTitle;
    }
}
