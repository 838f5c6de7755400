/*
 * A DataGridView that can let mouse hit-tests pass through to the window beneath it when
 * ExStyleTransparent is set outside design mode. It does this by adding the Transparent extended
 * style when the window is created and answering WM_NCHITTEST with -1. It also clips siblings and
 * children, double-buffers, hides focus cues, can use a substitute default cursor and offers
 * PerformClick to raise Click from code.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Global;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class DataGridViewEx : DataGridView
    {
        public DataGridViewEx()
        {
            InitializeComponent();
            // ResizeRedraw repaints the whole control on every resize, not just the newly exposed
            // strip.
            DoubleBuffered = ResizeRedraw = true;

            // (avoid getting transparent background)
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        public bool ExStyleTransparent { get; set; }
        public Cursor CursorDefault { get; set; }
        protected override Cursor DefaultCursor { get { return CursorDefault == null ? base.DefaultCursor : CursorDefault; } }
        protected override bool ShowFocusCues { get { return false; } }

        protected override CreateParams CreateParams
        {
            get
            {
                var cp = base.CreateParams;
                cp.Style |= (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);

                // avoid "sign" when DesignMode (avoid bad resize)
                if (!DesignMode)
                    cp.ExStyle |= (int)(ExStyleTransparent ? CreateParamExStyle.Transparent : 0);

                return cp;
            }
        }

        private void InitializeComponent()
        {
            ((ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();

            this.Margin = new System.Windows.Forms.Padding(0);
            ((ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == (int)WindowsMessages.NCHITTEST && !DesignMode)
            {
                // -1 is HTTRANSPARENT, so Windows hands the mouse message to the window
                // underneath; it is assigned after base.WndProc so it replaces the grid's own
                // answer.
                if (ExStyleTransparent)
                    m.Result = (IntPtr)(-1);
            }
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }
    }
}
