/*
 * Borderless form that clips itself to an outline from GraphicsPathHelper and shows a
 * ShadowEffectForm behind it. The shadow is created the first time the form becomes visible and is
 * closed when the form closes. The clipping region is recomputed on creation, on every resize and
 * whenever RoundStyle changes.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms.VisualStyles;


namespace Zenvitor.Utils.ScreenRecorder.BaseForms
{
    public class ShadowedForm : BaseForm
    {
        private ShadowEffectForm shadow;
        private RoundStyle roundStyle;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Changing the style rebuilds the window region at once. Setting the same value is a
        /// no-op.
        /// </summary>
        protected RoundStyle RoundStyle
        {
            get { return this.roundStyle; }

            set
            {
                if (this.roundStyle != value)
                {
                    this.roundStyle = value;
                    this.SetReion();
                }
            }
        }

        public ShadowedForm()
            : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The shadow is created lazily on the first visible transition only, outside the designer.
        /// Later hide/show cycles reuse it. DisableUserClose is copied and kept in sync so the
        /// shadow follows the same close policy.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            if (this.Visible && !this.DesignMode)
            {
                if (this.shadow == null)
                {
                    this.shadow = new ShadowEffectForm(this);
                    //如果设置了DisableUserClose，则在ShadowEffectForm里面自己处理;
                    this.shadow.DisableUserClose = this.DisableUserClose;
                    this.EnableSafeCloseChanged += (a, b) =>
                    {
                        this.shadow.DisableUserClose = this.DisableUserClose;
                    };
                    this.shadow.Show();
                }
            }
            base.OnVisibleChanged(e);
        }

        /// <summary>
        /// Closes the shadow window and drops the reference after the base close handling has run.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            if (this.shadow != null)
            {
                this.shadow.Close();
                this.shadow = null;
            }
        }

        protected override void OnCreateControl()
        {
            base.OnCreateControl();
            this.SetReion();
        }


        /// <summary>
        /// The shadow shows only in the Normal state, so it is hidden while the form is maximized
        /// or minimized.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            this.SetReion();

            if (this.shadow != null)
            {
                this.shadow.Visible = (this.WindowState == FormWindowState.Normal);
            }
        }

        /// <summary>
        /// The region built from the path alone can leave out the outline's edge pixels. Widening
        /// the path with a 1-pixel pen and uniting it adds that outline band to the region.
        /// </summary>
        private void SetReion()
        {
            using (var path = GraphicsPathHelper.CreatePath(new Rectangle(Point.Empty, this.Size), 2, this.RoundStyle, true))
            {
                Region newRegion = new Region(path);
                path.Widen(Pens.White);
                newRegion.Union(path);
                this.Region = newRegion;
            }
        }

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
            this.SuspendLayout();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "ShadowedForm";
            this.Text = "ShadowedForm";
            this.ResumeLayout(false);
        }

    }
}
