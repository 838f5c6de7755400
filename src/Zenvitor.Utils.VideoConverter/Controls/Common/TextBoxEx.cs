/*
 * Text box that can draw its FixedSingle border in BorderColor, ignore mouse hit tests, and hide
 * its caret while read-only. The border is painted straight onto the window's device context after
 * each native paint. Window styles and hit testing follow the same ExStyleTransparent rule as the
 * table panel.
 */
#region using directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;

#endregion

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class TextBoxEx : TextBox
    {
        public TextBoxEx()
        {
            InitializeComponent();
            Font = Fonts.Font12;

            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        #region protected properties overriden

        public bool ExStyleTransparent { get; set; }

        /// <summary>
        ///     Gets or sets the color of the border.
        /// </summary>
        [Bindable(true), DefaultValue(typeof(Color), ""), Category("Appearance")]
        public Color BorderColor { get; set; }

        /// <summary>
        ///     Harmless if not set. If set it overrides the default cursor.
        /// </summary>
        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor
        {
            get { return CursorDefault ?? base.DefaultCursor; }
        }

        protected override bool ShowFocusCues
        {
            // No focus rectangles are drawn for this box.
            get { return false; }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                // The clipping style bits are always added. The transparent extended style is
                // added only outside the designer and only when ExStyleTransparent is set.
                cp.Style |= (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);
                if (!DesignMode)
                    cp.ExStyle |= (int)(ExStyleTransparent ? CreateParamExStyle.Transparent : 0);
                return cp;
            }
        }

        #endregion

        private void InitializeComponent()
        {
            SuspendLayout();
            BackgroundImageLayout = ImageLayout.Center;
            ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            switch (m.Msg)
            {
                // The border is drawn after the native paint so it stays on top; it only happens
                // with FixedSingle, and the window size is used so the outline covers the native
                // border.
                case 0xF: //WM_PAINT
                    if (BorderStyle == BorderStyle.FixedSingle)
                    {
                        // GetWindowDC covers the whole window including the non-client frame, so
                        // (0,0) is the outer corner.
                        IntPtr dc = NativeMethods.GetWindowDC(m.HWnd);
                        if (dc != IntPtr.Zero)
                        {
                            using (var g = Graphics.FromHdc(dc))
                            {
                                g.DrawRectangle(new Pen(BorderColor),
                                    new Rectangle(0, 0,
                                        Width - 1, Height - 1));
                            }
                            // The Graphics is disposed before the DC is released, because it draws
                            // through that handle.
                            NativeMethods.ReleaseDC(m.HWnd, dc);
                            // A zero result marks the paint message as handled.
                            m.Result = IntPtr.Zero;
                        }
                    }
                    break;

                case (int)WindowsMessages.NCHITTEST:
                    if (!DesignMode && ExStyleTransparent)
                        m.Result = (IntPtr) (-1);
                    break;
            }
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);

            // While read-only, the caret is hidden when focus arrives and after each mouse press,
            // so no insertion point shows even though text can still be selected.
            if ((ReadOnly))
            {
                NativeMethods.HideCaret(new HandleRef(this, Handle));
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            if ((ReadOnly))
            {
                NativeMethods.HideCaret(new HandleRef(this, Handle));
            }
        }
    }
}
