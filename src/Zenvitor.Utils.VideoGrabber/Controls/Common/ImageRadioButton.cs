/*
 * Gives ImageCheckBox buttons radio-button grouping. Every live instance is registered in a static
 * dictionary, and buttons whose GroupID is the same object form a group. Checking one button
 * unchecks the others in its group, and a checked button refuses to become unchecked unless
 * another group member is checked. GroupID follows the parent control, and instances leave the
 * registry on Dispose.
 */
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Linq;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class ImageRadioButton : ImageCheckBox
    {
        /// <summary>
        /// Static registry of all live radio buttons, used as a concurrent set whose values are
        /// null. It is shared by every form, so lookups filter entries by GroupID.
        /// </summary>
        private static readonly ConcurrentDictionary<ImageRadioButton, object> Instances
            = new ConcurrentDictionary<ImageRadioButton, object>();

        public ImageRadioButton()
        {
            InitializeComponent();
            Instances.TryAdd(this, null);
        }

        public object GroupID { get; set; }

        #region Designer

        private void InitializeComponent()
        {
            SuspendLayout();
            FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            FlatAppearance.BorderSize = 0;
            FlatAppearance.CheckedBackColor = Color.Transparent;
            FlatAppearance.MouseDownBackColor = Color.Transparent;
            FlatAppearance.MouseOverBackColor = Color.Transparent;
            ResumeLayout(false);
        }

        #endregion

        #region Override

        protected override void Dispose(bool disposing)
        {
            object obj;
            // Removing the entry keeps the static registry from holding on to disposed controls.
            Instances.TryRemove(this, out obj);
            base.Dispose(disposing);
        }

        protected override void OnParentChanged(EventArgs e)
        {
            base.OnParentChanged(e);
            // Every parent change resets GroupID to the new parent and overwrites any value set
            // earlier. GroupID values are compared by reference.
            GroupID = Parent;
        }

        protected override bool OnCheckedChanging(bool raiseEvents)
        {
            if (!DesignMode)
            {
                // Unchecking is allowed only when another member of the same group is already
                // checked, so clicking the checked button cannot leave the group with nothing
                // checked; checking is always allowed. In design mode every change is accepted
                // without consulting the base.
                var canChange = !Checked ||
                           Instances.Keys.Where(radio => radio != this && radio.GroupID == GroupID)
                                    .Any(radio => radio.Checked);
                return canChange && base.OnCheckedChanging(raiseEvents);
            }
            return true;
        }

        protected override void OnCheckedChanged(bool raiseEvents)
        {
            // Runs after this button becomes checked and sets Checked to false on every other
            // button with the same GroupID.
            if (Checked)
            {
                Instances.Keys.Where(radio => radio != this && radio.GroupID == GroupID)
                         .ForEach(radio => radio.Checked = false);
            }
            base.OnCheckedChanged(raiseEvents);
        }

        protected override bool CanDrawBackgroundDesignMode()
        {
            // Only exact ImageRadioButton instances use this design-mode background; subclasses do
            // not.
            return GetType() == typeof (ImageRadioButton);
        }

        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            // Checked buttons get an OrangeRed outline and unchecked ones YellowGreen unless
            // BorderColor is set. Disabled buttons also get a cross in that color.
            var defColor = Checked ? Color.OrangeRed : Color.YellowGreen;
            using (var borderPen = new Pen(!BorderColor.IsEmpty ? BorderColor : defColor))
            using (var backgroundBrush = new SolidBrush(BackColor))
            {
                g.DrawRoundRectangle(new RoundRectangleArgs
                {
                    Rectangle = rect,
                    CornerRadius = CornerRadius,
                    DrawBackground = !backgroundBrush.Color.IsEmpty,
                    BackgroundBrush = backgroundBrush,
                    DrawBorder = !borderPen.Color.IsEmpty,
                    BorderPen = borderPen,
                    ScaleX = DpiEx.ScaleX,
                    ScaleY = DpiEx.ScaleY
                });
            }
            if (Disabled || !Enabled)
            {
                using (var pen = new Pen(defColor, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(pen, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1, rect.Bottom - 1));
                    g.DrawLine(pen, new PointF(rect.Left, rect.Bottom - 1), new PointF(rect.Right - 1, rect.Top));
                }
            }
        }

        #endregion
    }
}
