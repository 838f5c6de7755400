/*
 * Owner-draws a fixed-height list box and paints each item as a rounded rectangle, with colors
 * chosen by the item's visual state. OnDrawItem sorts each item into disabled, normal, hover or
 * down, and the three Get*Color methods turn that state into fore, back and border colors, falling
 * back to the normal colors. OnMouseMove and OnMouseLeave remember the last hovered index, so only
 * the items whose hover state changes are invalidated and repainted. With ClickToClose set, a
 * click closes the nearest enclosing ToolStripDropDown, so the list can serve as a drop-down
 * picker.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class ImageListBox : ListBoxEx
    {
        public ImageListBox()
        {
            // NormalForeColor is the last fallback in GetForeColor, so it starts as black rather
            // than empty to keep item text visible when no other fore color is set.
            NormalForeColor = Color.Black;
            InitializeComponent();
        }

        #region Properties

        [DefaultValue(false)]
        public bool ClickToClose { get; set; }

        [DefaultValue(typeof (Color), "Black")]
        public Color NormalForeColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DownForeColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color HoverForeColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DisableForeColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color NormalBackColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DownBackColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color HoverBackColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DisableBackColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color NormalBorderColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DownBorderColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color HoverBorderColor { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color DisableBorderColor { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof (ArcRadiusF), "0,0,0,0")]
        public ArcRadiusF ItemCornerRadius { get; set; }

        #endregion

        #region Event Handler

        /// <summary>
        /// The state codes come from OnDrawItem: -1 disabled, 0 normal, 1 hover, 2 selected or
        /// checked. Down falls back to hover, and any empty result falls back to NormalForeColor;
        /// for example, state 2 with DownForeColor and HoverForeColor both unset returns
        /// NormalForeColor. Disabled without DisableForeColor gives NormalForeColor at alpha 128,
        /// so black becomes half-transparent black.
        /// </summary>
        protected virtual Color GetForeColor(int state = 0)
        {
            var result = state == -1
                ? !DisableForeColor.IsEmpty ? DisableForeColor : Color.FromArgb(128, NormalForeColor)
                : (state == 2
                    ? !DownForeColor.IsEmpty ? DownForeColor : HoverForeColor
                    : state == 1 ? HoverForeColor : NormalForeColor);
            if (result.IsEmpty)
            {
                return NormalForeColor;
            }
            return result;
        }

        /// <summary>
        /// Uses the same state mapping as GetForeColor. In the disabled case an empty
        /// NormalBackColor stays empty instead of getting alpha 128, and the result then falls back
        /// to NormalBackColor itself.
        /// </summary>
        protected virtual Color GetBackColor(int state = 0)
        {
            var result = state == -1
                ? !DisableBackColor.IsEmpty ? DisableBackColor
                    : NormalBackColor.IsEmpty ? NormalBackColor : Color.FromArgb(128, NormalBackColor)
                : (state == 2
                    ? !DownBackColor.IsEmpty ? DownBackColor : HoverBackColor
                    : state == 1 ? HoverBackColor : NormalBackColor);
            if (result.IsEmpty)
            {
                return NormalBackColor;
            }
            return result;
        }

        /// <summary>
        /// Uses the same state mapping as GetForeColor for the border colors; unset border colors
        /// end as NormalBorderColor, which may itself be empty.
        /// </summary>
        protected virtual Color GetBorderColor(int state = 0)
        {
            var result = state == -1
                ? !DisableBorderColor.IsEmpty ? DisableBorderColor : Color.FromArgb(128, NormalBorderColor)
                : (state == 2
                    ? !DownBorderColor.IsEmpty ? DownBorderColor : HoverBorderColor
                    : state == 1 ? HoverBorderColor : NormalBorderColor);
            if (result.IsEmpty)
            {
                return NormalBorderColor;
            }
            return result;
        }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            // Items are painted only when the list is non-empty and e.Index passes the IsClampNeq
            // check against -1 and Items.Count. base.OnDrawItem runs either way, so DrawItem
            // subscribers are still raised.
            if (Items.Count > 0 && e.Index.IsClampNeq(-1, Items.Count))
            {
                var rect = e.Bounds;
                var g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
                // The half-pixel offset is applied only when DpiEx reports scaling.
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }
                // Disabled wins over everything, and selected or checked gives 2. Otherwise an
                // item counts as hovered (1) either from the HotLight flag or because it is the
                // item under the current mouse position, which covers repaints caused by the
                // invalidation in OnMouseMove.
                var state = Enabled
                    ? (e.State & DrawItemState.Selected) == 0 &&
                      (e.State & DrawItemState.Checked) == 0
                        ? (e.State & DrawItemState.HotLight) == 0 && e.Index != IndexFromPoint(
                            PointToClient(MousePosition))
                            ? 0
                            : 1
                        : 2
                    : -1;
                using (var borderPen = new Pen(GetBorderColor(state)))
                using (var backgroundBrush = new SolidBrush(GetBackColor(state)))
                {
                    // The whole item bounds are filled and outlined, with ItemCornerRadius scaled
                    // by the DPI factors.
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rect,
                        CornerRadius = ItemCornerRadius,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY,
                        DrawBorder = true,
                        BorderPen = borderPen,
                        DrawBackground = true,
                        BackgroundBrush = backgroundBrush
                    });
                }
                using (var strFormat = new StringFormat(StringFormat.GenericDefault)
                {
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags =
                        StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap
                })
                using (var textBrush = new SolidBrush(GetForeColor(state)))
                {
                    var textRect = rect;
                    // The text is inset by a DPI-scaled 4 pixels on the left and right. With
                    // NoWrap and ellipsis trimming, long item text stays on one line and ends in
                    // an ellipsis.
                    textRect.Inflate(DpiEx.GetScaledSize(-4, 0));
                    g.DrawString(GetItemText(Items[e.Index]), e.Font, textBrush, textRect, strFormat);
                }
            }
            base.OnDrawItem(e);
        }

        /// <summary>
        /// Index of the item last drawn as hovered, or -1 when there is none; the mouse handlers
        /// read and write it to limit invalidation.
        /// </summary>
        private volatile int _lastHoverIndex = -1;

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (Items.Count > 0)
            {
                var hoverIndex = IndexFromPoint(e.Location);
                // Nothing is invalidated while the pointer stays on the same item. On a change,
                // the old item is repainted to lose its hover look and the new one to gain it.
                // Over empty space IndexFromPoint returns -1, and the IsClamp checks keep that
                // value away from GetItemRectangle.
                if (_lastHoverIndex != hoverIndex)
                {
                    if (_lastHoverIndex.IsClamp(0, Items.Count - 1))
                    {
                        Invalidate(GetItemRectangle(_lastHoverIndex));
                    }
                    if (hoverIndex.IsClamp(0, Items.Count - 1))
                    {
                        Invalidate(GetItemRectangle(hoverIndex));
                    }
                    _lastHoverIndex = hoverIndex;
                }
            }
            base.OnMouseMove(e);
        }

        /// <summary>
        /// Leaving the control clears the hover index and repaints the previously hovered item so
        /// it does not stay highlighted.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            if (Items.Count > 0 &&
                _lastHoverIndex.IsClamp(0, Items.Count - 1))
            {
                Invalidate(GetItemRectangle(_lastHoverIndex));
            }
            _lastHoverIndex = -1;
            base.OnMouseLeave(e);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            // The base click runs first, so Click handlers see the selection before the drop-down
            // closes.
            base.OnMouseClick(e);
            if (ClickToClose)
            {
                var parentDropDownCtl = Parent;
                // Walks up the parent chain to the first ToolStripDropDown; if there is none, the
                // click does nothing more.
                while (parentDropDownCtl != null && !(parentDropDownCtl is ToolStripDropDown))
                {
                    parentDropDownCtl = parentDropDownCtl.Parent;
                }
                if (parentDropDownCtl != null)
                {
                    (parentDropDownCtl as ToolStripDropDown).Close();
                }
            }
        }

        #endregion

        #region Designer

        /// <summary>
        /// OwnerDrawFixed is what makes OnDrawItem run for each item. IntegralHeight false lets the
        /// control keep any height instead of snapping to whole items.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            DrawMode = DrawMode.OwnerDrawFixed;
            IntegralHeight = false;
            ResumeLayout(false);
        }

        #endregion
    }
}
