/*
 * Gives a ToolStrip that, when a left mouse press activates it, moves focus to its parent control
 * before normal message handling continues.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Controls
{
    public class ToolStripEx : ToolStrip
    {
        private const uint WM_MOUSEACTIVATE = 0x0021;
        private const uint WM_LBUTTONDOWN = 0x0201;

        public ToolStripEx()
            : base()
        {
            InitializeComponent();
        }

        protected override void WndProc(ref Message m)
        {
            // For WM_MOUSEACTIVATE, the high word of LParam holds the mouse message that caused
            // the activation.
            if (m.Msg == WM_MOUSEACTIVATE && (((int)m.LParam) >> 16) == WM_LBUTTONDOWN)
            {
                this.Parent.Focus();                                
            }
            base.WndProc(ref m);
        }

        #region 设计器代码

        private System.ComponentModel.IContainer components;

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
            components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
