/*
 * A flow layout panel with a transparent, double-buffered background that can draw one-pixel
 * borders on chosen sides. It stretches each added child across the axis it does not flow along.
 * AddControl raises ControlToAdd so subscribers can veto an add by setting Canceled, adds the
 * control otherwise, then pumps the message queue. AddRangeControl adds the leading controls one
 * at a time and the rest under a single suspended layout.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle
{
    public class WImageFlowLayoutPanel : FlowLayoutPanel
    {
        public WImageFlowLayoutPanel()
        {
            // No border is drawn until BorderSides names a side and BorderColor is non-empty,
            // since OnPaintBackground checks both.
            BorderSides = AnchorStyles.None;
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            // A transparent BackColor requires SupportsTransparentBackColor, and clearing Opaque
            // keeps background painting on, which the border drawing relies on.
            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            this.SetStyle(ControlStyles.Opaque, false);
            Margin = Padding = Padding.Empty;
            BackColor = ForeColor = Color.Transparent;
            BackgroundImageLayout = ImageLayout.Center;

            // The sender is this panel, so entering it returns its parent's cursor to the default.
            MouseEnter += (o, eventArgs) =>
            {
                if (o is Control && (o as Control).Parent != null)
                {
                    (o as Control).Parent.ResetCursor();
                }                
            };

            // Example: a LeftToRight panel 40 high with top and bottom padding of 5 gives the
            // child a height of 30. The checked arithmetic throws on overflow instead of wrapping.
            ControlAdded += (sender, args) =>
            {
                var c = sender as FlowLayoutPanel;

                if (c == null) return;
                switch (c.FlowDirection)
                {
                    case FlowDirection.LeftToRight:
                    case FlowDirection.RightToLeft:
                        args.Control.Height = checked(c.Height - c.Padding.Top - c.Padding.Bottom);
                        // Only the child at index 0 gets Left as its second anchor and later ones
                        // get Bottom; the vertical case mirrors this with Top and Right.
                        args.Control.Anchor = (AnchorStyles.Top | (c.Controls.IndexOf(args.Control) == 0 ? AnchorStyles.Left : AnchorStyles.Bottom));
                        break;
                    case FlowDirection.BottomUp:
                    case FlowDirection.TopDown:
                        args.Control.Width = checked(c.Width - c.Padding.Left - c.Padding.Right);
                        args.Control.Anchor = (AnchorStyles.Left | (c.Controls.IndexOf(args.Control) == 0 ? AnchorStyles.Top : AnchorStyles.Right));
                        break;
                }
            };
        }

        /// <summary>
        /// Used as a set of sides rather than for anchoring; None draws no border.
        /// </summary>
        public AnchorStyles BorderSides { get; set; }

        /// <summary>
        /// While this is Color.Empty, no border is drawn whatever BorderSides holds.
        /// </summary>
        public Color BorderColor { get; set; }

        /// <summary>
        /// Returning false suppresses the dotted focus rectangle.
        /// </summary>
        protected override bool ShowFocusCues
        {
            get { return false; }
        }
        protected override CreateParams CreateParams
        {
            get
            {
                var cp = base.CreateParams;
                // Clipping children and siblings makes this panel's painting skip the areas covered
                // by child and sibling windows.
                cp.Style |= (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);
                return cp;
            }
        }

        /// <summary>
        /// Raised by AddControl before each add; a handler sets Canceled to keep the control out.
        /// </summary>
        public event EventHandler<ControlToAddEventArgs> ControlToAdd;

        /// <summary>
        /// Borders go on top of the base background as lines on the inner client edge. The -1
        /// offsets keep them inside, so a width of 100 puts the right border at x = 99.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            base.OnPaintBackground(e);

            var rectangle = ClientRectangle;
            var graphics = e.Graphics;
            if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
            {
                if (!BorderColor.IsEmpty)
                {
                    graphics.DrawLine(new Pen(BorderColor), new Point(0, 0), new Point(0, rectangle.Bottom - 1));
                }
            }
            if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
            {
                if (!BorderColor.IsEmpty)
                {
                    graphics.DrawLine(new Pen(BorderColor), new Point(rectangle.Right - 1, 0), new Point(rectangle.Right - 1, rectangle.Bottom - 1));
                }
            }
            if ((BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
            {
                if (!BorderColor.IsEmpty)
                {
                    graphics.DrawLine(new Pen(BorderColor), new Point(0, 0), new Point(rectangle.Right - 1, 0));
                }
            }
            if ((BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
            {
                if (!BorderColor.IsEmpty)
                {
                    graphics.DrawLine(new Pen(BorderColor), new Point(0, rectangle.Bottom - 1), new Point(rectangle.Right - 1, rectangle.Bottom - 1));
                }
            }
        }

        /// <summary>
        /// DoEvents runs even when the add is canceled, letting pending paint and input messages
        /// run after each control.
        /// </summary>
        public void AddControl(Control control)
        {
            var eventArgs = new ControlToAddEventArgs(control);
            ControlToAdd.Raise(this, eventArgs);

            if (!eventArgs.Canceled)
                Controls.Add(control);

            Application.DoEvents();
        }
        public void AddRangeControl(IEnumerable<Control> controls)
        {
            var array = controls.ToArray();
            // take only those that may fit in the visible area
            var length = 1 + array.TakeWhileAggregate(0, (height, control) => height + control.Height + control.Margin.Top + control.Margin.Bottom, height => height < ClientSize.Height - Padding.Top - Padding.Bottom).Count();
            array.Take(length).ForEach(control => AddControl(control));
            
            // others things are added later
            if (array.Length <= length)
                return;

            // The remaining controls are added with layout suspended, so ResumeLayout lays them
            // out once; the finally block resumes layout even if an add throws.
            SuspendLayout();
            try
            {
                array.Skip(length).ForEach(control => AddControl(control));
            }
            finally
            {
                ResumeLayout();
            }
        }
    }
    public class ControlToAddEventArgs : ControlEventArgs
    {
        public ControlToAddEventArgs(Control control)
            : base(control)
        {
        }

        public bool Canceled { get; set; }
    }
}
