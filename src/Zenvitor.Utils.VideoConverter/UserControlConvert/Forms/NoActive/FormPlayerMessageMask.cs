/*
 * Overlay form that sits over a parent control's on-screen area and paints its Text in light blue,
 * with no corner rounding or shadow. The constructor sizes it to the parent, and PerformPaint
 * draws the text inside an inset rectangle.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
using static Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive
{
    class FormPlayerMessageMask : ShadowWindow
    {
        public FormPlayerMessageMask(Control parentControl) : base(parentControl)
        {
            InitializeComponent();
            base.CornerRadius = (ArcRadiusF)ArcRadius.Empty;
            base.CornerRadiusAdjust = (ArcRadiusF)ArcRadius.Empty;
            base.ShadowThickness = 0;
            base.BackColor = Color.Transparent;
            base.ForeColor = Color.FromArgb(0x66, 0xcc, 0xff);
            Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods.RECT rect = new Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods.RECT();
            // GetWindowRect returns screen coordinates, matching what Bounds means for a top-level
            // form, so the mask lands over the parent wherever it sits.
            GetWindowRect(ParentControl.Handle, ref rect);
            this.Bounds = (Rectangle)rect;
        }
        protected override void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner, float scaleX = 1, float scaleY = 1)
        {
            // Shrinks each side by 48 horizontal and 32 vertical units, scaled; at scaleX 2 a
            // 400-wide rectangle keeps 400 − 2·96 = 208.
            rcInner.Inflate(-48 * scaleX, -32 * scaleY);
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
            using (SolidBrush brush = new SolidBrush(this.ForeColor))
            {
                // Text wraps inside the inset rectangle and anything past it is clipped.
                g.DrawString(this.Text, this.Font, brush, rcInner, StringFormat.GenericDefault);
            }
        }

        private IContainer components = null;
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on explicit disposal, not from a finalizer.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // FormPlayerMask
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.ClientSize = new Size(274, 229);
            this.ControlBox = false;
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormPlayerMask";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "PlayerMask";
            this.ResumeLayout(false);

        }
    }
}
