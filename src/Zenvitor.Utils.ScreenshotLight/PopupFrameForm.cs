/*
 * Draws a custom header on the popup: a colored band, an optional icon, the title text and a close
 * image that switches between normal, hover and pressed states. The mouse handlers track hover and
 * press over the close rectangle through two properties, and each property repaints only that
 * rectangle when its value changes. A left click inside the rectangle calls DoClose. WndProc
 * answers hit tests so the title area works as a caption for dragging, and it drops the
 * double-click maximize command. All header geometry goes through DpiProcessor, so its proportions
 * hold under higher DPI settings.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using Zenvitor.Utils.ScreenshotLight.BaseForms;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    ///<summary>
    /// PopupFrameForm is a popup form with a custom drawn header.
    ///</summary>
    /// <remarks>
    ///<para>
    /// PopupFrame has a close button, which closes the form.
    ///</para>
    /// <para>
    /// It uses dpi processor to scale the header elements to work with special DPI environment for Windows 7 or higher.
    /// The purpose of using dpi processor is to keep every element's size ratio to all screens when the system DPI
    /// setting changes. (for example, under a 100% DPI setting, a label may have 250px between. But once the DPI
    /// setting change to 125%, both input text and the distance between will still maintain as 250px, which leads to
    /// something not matching to 125% screen. In fact the distance should be 312px to maintain in a 125% context).
    /// </para>
    ///</remarks>
    internal partial class PopupFrameForm : ShadowedForm
    {
        /// <summary>
        /// Header height is 30 pixels before vertical DPI scaling. Painting, the vertical centering
        /// of the close button and the title rectangle all depend on it.
        /// </summary>
        protected static readonly int HeaderHeight = DpiProcessor.GetScaledValue(30, ScaleXY.Y);

        private static readonly Brush headerForeBrush = new SolidBrush(Color.FromArgb(0xdd, 0xdd, 0xdd));

        protected Color HeaderBackColor
        {
            get { return headerBackColor; }
            set
            {
                // Only a real change invalidates the whole form, so assigning the same color costs
                // no repaint.
                if (headerBackColor != value)
                {
                    headerBackColor = value;
                    this.Invalidate();
                }
            }
        }

        Color headerBackColor = Color.FromArgb(0x33, 0x33, 0x33);

        private bool MouseHoverClose
        {
            get { return mouseHoverClose; }
            set
            {
                if (mouseHoverClose != value)
                {
                    mouseHoverClose = value;
                    // Invalidating just the close rectangle keeps hover changes from repainting
                    // the whole form.
                    this.Invalidate(GetCloseButtonRect());
                }
            }
        }

        private bool mouseHoverClose = false;

        private bool MouseDownClose
        {
            get { return mouseDownClose; }
            set
            {
                if (mouseDownClose != value)
                {
                    mouseDownClose = value;
                    this.Invalidate(GetCloseButtonRect());
                }
            }
        }

        private bool mouseDownClose = false;

        public PopupFrameForm()
        {
            InitializeComponent();

            this.RoundStyle = RoundStyle.All;
            this.CornerRadius = 6;
            this.Text = "";
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            // The band is filled only when its color differs from BackColor and has a nonzero
            // alpha; otherwise nothing is drawn over the background.
            if (HeaderBackColor != BackColor)
            {
                if (HeaderBackColor.A > 0)
                {
                    using (var b = new SolidBrush(HeaderBackColor))
                    {
                        e.Graphics.FillRectangle(b, new Rectangle(0, 0, this.Width, HeaderHeight));
                    }
                }
            }

            if (this.ShowIcon && this.Icon != null)
            {
                e.Graphics.DrawIcon(this.Icon, GetHeaderLogoRect());
            }

            if (!string.IsNullOrEmpty(this.Text))
            {
                e.Graphics.DrawString(this.Text, Fonts.Font12, headerForeBrush, GetTitleRect(),
                                      StrFormat.VCenteredHNear);
            }

            // The pressed state takes precedence over hover, so the pressed image stays while the
            // button is held.
            e.Graphics.DrawImage(MouseDownClose
                                     ? ResMgr.Table.PopupCloseDown
                                     : MouseHoverClose
                                           ? ResMgr.Table.PopupCloseHover
                                           : ResMgr.Table.PopupCloseNormal, GetCloseButtonRect());
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            this.MouseHoverClose = GetCloseButtonRect().Contains(e.Location);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            if (e.Button == MouseButtons.Left)
            {
                // Only a left press inside the close rectangle sets the pressed state; OnMouseUp
                // clears it for any button.
                this.MouseDownClose = GetCloseButtonRect().Contains(e.Location);
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            this.MouseHoverClose = false;
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            this.MouseDownClose = false;
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (e.Button == MouseButtons.Left)
            {
                // The click position is checked again, so pressing on the button, moving off and
                // releasing does not close the form.
                if (GetCloseButtonRect().Contains(e.Location))
                {
                    DoClose();
                }
            }
        }

        private Rectangle GetHeaderLogoRect()
        {
            return new Rectangle(DpiProcessor.GetScaledPoint(10, 7), DpiProcessor.GetScaledSize(16, 16));
        }

        private Rectangle GetCloseButtonRect()
        {
            Size buttonSize = DpiProcessor.GetScaledSize(16, 16);
            // At a scale factor of 1 and a width of 284, this gives x = 284 - 8 - 16 = 260 and y =
            // (30 - 16) / 2 = 7, which sits 8 pixels from the right edge and is centered in the
            // header.
            return new Rectangle(Width - DpiProcessor.GetScaledValue(8, ScaleXY.X) - buttonSize.Width,
                                 (HeaderHeight - buttonSize.Height)/2,
                                 buttonSize.Width,
                                 buttonSize.Height);
        }

        private Rectangle GetTitleRect()
        {
            // The title runs from 34 to Width - 28, which leaves room for the logo (10 + 16 = 26)
            // and the close button (8 + 16 = 24). The caption hit test therefore never covers the
            // close button.
            return Rectangle.FromLTRB(DpiProcessor.GetScaledValue(34, ScaleXY.X), 0,
                                      Width - DpiProcessor.GetScaledValue(28, ScaleXY.X), HeaderHeight);
        }

        private const int WIN32_WM_NCHITTEST = 0x84;

        private const int WIN32_WM_SYSCOMMAND = 0x112;

        private const int WIN32_SC_MAXIMIZE2 = 0xF032;

        private const int WIN32_HTCAPTION = 0x2;

        private static int LOWORD(int value)
        {
            // The cast to short keeps negative screen coordinates negative, as on monitors left of
            // or above the primary one.
            return (short) (value & 0xffff);
        }

        private static int HIWORD(int value)
        {
            return (short) (value >> 16);
        }

        protected override void WndProc(ref Message m)
        {
            // Setting this to false means the message is fully handled here and never reaches the
            // default handling.
            bool useBase = true;

            switch (m.Msg)
            {
                case WIN32_WM_NCHITTEST: // Tell Windows when mouse hover specified controls (i.e. caption, caption button)
                    useBase = !WmNcHitTest(ref m);
                    break;
                case WIN32_WM_SYSCOMMAND: // Prevent maximize by double click.
                    // WParam is cleared and base is skipped, so Windows never acts on this
                    // command.
                    if (m.WParam == (IntPtr) WIN32_SC_MAXIMIZE2)
                    {
                        m.WParam = IntPtr.Zero;
                        useBase = false;
                    }
                    break;
            }

            if (useBase)
            {
                base.WndProc(ref m);
            }
        }

        private bool WmNcHitTest(ref Message m)
        {
            // LParam is truncated to 32 bits unchecked, so a 64-bit pointer value cannot throw on
            // conversion.
            int lParam = unchecked((int) m.LParam.ToInt64());
            Point pt = new Point(LOWORD(lParam), HIWORD(lParam));
            pt = this.PointToClient(pt);

            if (GetTitleRect().Contains(pt)
                || (!ShowIcon && GetHeaderLogoRect().Contains(pt)))
            {
                // Reporting a caption lets Windows drag the window from the title area. Over a
                // caption area the client mouse handlers don't run, so the hover state is updated
                // here instead.
                m.Result = new IntPtr(WIN32_HTCAPTION);
                MouseHoverClose = GetCloseButtonRect().Contains(pt);

                return (true);
            }
            return (false);
        }
    }
}
