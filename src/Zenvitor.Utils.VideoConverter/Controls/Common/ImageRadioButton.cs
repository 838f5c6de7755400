/*
 * Makes a checkbox-based button act as a radio button through a static, thread-safe registry of
 * all live instances, used as a set, with an entry added in the constructor and removed on
 * Dispose. GroupID is reset to the current Parent whenever the parent changes. Checking one button
 * unchecks the other buttons with the same GroupID, and the changing hook rejects clearing the
 * checked button when no other group member is checked. In design mode it draws a placeholder
 * outline, crossed out when disabled.
 */
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Linq;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Boolean = System.Boolean;
using EventArgs = System.EventArgs;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ImageRadioButton : ImageCheckBox
    {
        public ImageRadioButton()
        {
            InitializeComponent();
            // The dictionary value is unused; only the keys matter.
            Instances.TryAdd(this, null);
        }

        /// <summary>
        /// Groups are matched with object ==, which is reference equality. A value set by hand is
        /// replaced on the next parent change.
        /// </summary>
        public object GroupID { get; set; }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.FlatAppearance.BorderSize = 0;
            this.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.ResumeLayout(false);
        }

        private static readonly ConcurrentDictionary<ImageRadioButton, object> Instances = new ConcurrentDictionary<ImageRadioButton, object>();
        protected override void Dispose(Boolean disposing) {
            // Removal keeps the static registry from holding disposed buttons.
            object a; Instances.TryRemove(this, out a); 
            base.Dispose(disposing);
        }
        protected override void OnParentChanged(EventArgs e) {
            base.OnParentChanged(e);
            GroupID = Parent;
        }

        /// <summary>
        /// Design mode skips group logic. Trace: A is checked and the user checks B. B's
        /// OnCheckedChanged sets A.Checked false, and A's check here sees B already checked, so the
        /// base is consulted. Unchecking A alone finds no checked peer and returns false.
        /// </summary>
        protected override bool OnCheckedChanging(bool raiseEvents) {
            if (DesignMode) return true;
            if (Checked && !Instances.Keys.Where(radio => radio != this && radio.GroupID == GroupID).Any(radio => radio.Checked))
                return false;
            return base.OnCheckedChanging(raiseEvents);
        }
        protected override void OnCheckedChanged(bool raiseEvents) {
            if (Checked)
                Instances.Keys.Where(radio => radio != this && radio.GroupID == GroupID).ForEach(radio => radio.Checked = false);
            base.OnCheckedChanged(raiseEvents);
        }
        /// <summary>
        /// Only the exact type draws this placeholder; subclasses do not.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode() {
            return GetType() == typeof (ImageRadioButton);
        }

        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            // Orange-red for checked and yellow-green otherwise serve as the border when
            // BorderColor is Empty, and as the cross color.
            var sharp = Checked ? Color.OrangeRed : Color.YellowGreen;
            using (var borderPen = new Pen(!BorderColor.IsEmpty ? BorderColor : sharp))
            using (var backBrush = new SolidBrush(BackColor))
                g.DrawRoundRectangle(new RoundRectangleArgs
                {
                    Rectangle = rect, CornerRadius = CornerRadius,
                    DrawBackground = !backBrush.Color.IsEmpty, BackgroundBrush = backBrush,
                    DrawBorder = !borderPen.Color.IsEmpty, BorderPen = borderPen,
                    ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY
                });
            // Disabled buttons get two diagonals, corner to corner.
            if (Disabled || !Enabled)
            {
                using (var xLinePen = new Pen(sharp, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(xLinePen, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1, rect.Bottom - 1));
                    g.DrawLine(xLinePen, new PointF(rect.Left, rect.Bottom - 1), new PointF(rect.Right - 1, rect.Top));
                }
            }
        }
    }
}
