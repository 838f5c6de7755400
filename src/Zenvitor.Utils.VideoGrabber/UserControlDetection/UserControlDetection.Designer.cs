using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoGrabber.UserControlDetection
{
    partial class UserControlDetection
    {
        private PanelEx panelEx1;
        private TabControl tabControl;
        private UserControlChromeHeader tabHeader;
        
        private void InitializeComponent()
        {
            this.panelEx1 = new PanelEx();
            this.tabControl = new TabControl();
            this.tabHeader = new UserControlChromeHeader();
            this.panelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelEx1
            // 
            this.panelEx1.BackgroundImageLayout = ImageLayout.Center;
            this.panelEx1.BorderSides = AnchorStyles.None;
            this.panelEx1.Controls.Add(this.tabControl);
            this.panelEx1.CursorDefault = null;
            this.panelEx1.Dock = DockStyle.Fill;
            this.panelEx1.ExStyleTransparent = false;
            this.panelEx1.Font = new Font("Microsoft YaHei UI", 9F);
            this.panelEx1.ForeColor = Color.Transparent;
            this.panelEx1.Location = new Point(0, 180);
            this.panelEx1.Margin = new Padding(0);
            this.panelEx1.Name = "panelEx1";
            this.panelEx1.Size = new Size(1800, 1020);
            this.panelEx1.TabIndex = 1;
            // 
            // tabControl
            // 
            this.tabControl.Dock = DockStyle.Fill;
            this.tabControl.Location = new Point(0, 0);
            this.tabControl.Margin = new Padding(0);
            this.tabControl.Name = "tabControl";
            this.tabControl.Padding = new Point(0, 0);
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new Size(1800, 1020);
            this.tabControl.TabIndex = 0;
            // 
            // tabHeader
            // 
            this.tabHeader.BackColor = Color.FromArgb(249, 249, 249);
            this.tabHeader.Dock = DockStyle.Top;
            this.tabHeader.Font = new Font("Microsoft YaHei UI", 10.5F);
            this.tabHeader.Location = new Point(0, 0);
            this.tabHeader.Margin = new Padding(0);
            this.tabHeader.MinimumSize = new Size(0, 180);
            this.tabHeader.Name = "tabHeader";
            this.tabHeader.Size = new Size(1800, 180);
            this.tabHeader.TabIndex = 0;
            this.tabHeader.TabStop = false;
            // 
            // UserControlDetection
            // 
            this.AutoScaleDimensions = new SizeF(192F, 192F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.BackColor = Color.White;
            this.Controls.Add(this.panelEx1);
            this.Controls.Add(this.tabHeader);
            this.DoubleBuffered = true;
            this.Margin = new Padding(0);
            this.Name = "UserControlDetection";
            this.Size = new Size(1800, 1200);
            this.panelEx1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
