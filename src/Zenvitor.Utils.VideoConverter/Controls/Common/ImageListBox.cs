/*
 * Paints an owner-drawn list box whose items are rounded rectangles, with border, fill and text
 * colors picked from a state code: -1 for disabled, 2 for selected or checked, 1 for hover, 0 for
 * normal. OnDrawItem works out that code and passes it to the three color getters, where unset
 * state colors fall back toward the normal color. OnMouseMove and OnMouseLeave keep the hovered
 * index in a field and invalidate only the old and new item rectangles, so the hover colors get
 * repainted. When ClickToClose is set, a click closes the nearest enclosing ToolStripDropDown.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ImageListBox : ListBoxEx
    {
        /// <summary>
        /// Holds the index last seen under the cursor, with -1 meaning none; IndexFromPoint also
        /// yields -1 when the point is over no item.
        /// </summary>
        private volatile int _lastHoverIndex = -1;
        public ImageListBox()
        {
            // Only the normal text color gets a value; the other colors stay Empty, and the
            // getters read Empty as "not set".
            NormalForeColor = Color.Black;
            InitializeComponent();
        }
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
        [DefaultValue(typeof (ArcRadiusF), "0,0,0,0")]
        [Category("Appearance")]
        [Bindable(true)]
        public ArcRadiusF ItemCornerRadius { get; set; }

        /// <summary>
        /// Down falls back to hover, and disabled without its own color uses NormalForeColor at
        /// alpha 128. Any result still Empty becomes NormalForeColor: state 2 with DownForeColor
        /// and HoverForeColor both Empty gives HoverForeColor (Empty), so NormalForeColor.
        /// </summary>
        protected virtual Color GetForeColor(int state = 0)
        {
            var color = state == -1
                ? (!DisableForeColor.IsEmpty ? DisableForeColor : Color.FromArgb(128, NormalForeColor))
                : (state == 2
                    ? (!DownForeColor.IsEmpty ? DownForeColor : HoverForeColor)
                    : (state == 1 ? HoverForeColor : NormalForeColor));
            return color.IsEmpty ? NormalForeColor : color;
        }
        /// <summary>
        /// Unlike the other getters, disabled without DisableBackColor stays Empty when
        /// NormalBackColor is Empty, so no half-alpha fill appears; with a NormalBackColor set, it
        /// becomes that color at alpha 128.
        /// </summary>
        protected virtual Color GetBackColor(int state = 0)
        {
            var color = state == -1
                ? (!DisableBackColor.IsEmpty ? DisableBackColor
                    : NormalBackColor.IsEmpty ? NormalBackColor : Color.FromArgb(128, NormalBackColor))
                : (state == 2
                    ? (!DownBackColor.IsEmpty ? DownBackColor : HoverBackColor)
                    : (state == 1 ? HoverBackColor : NormalBackColor));
            return color.IsEmpty ? NormalBackColor : color;
        }
        /// <summary>
        /// Same fallback order as GetForeColor, applied to the border colors.
        /// </summary>
        protected virtual Color GetBorderColor(int state = 0)
        {
            var color = state == -1
                ? (!DisableBorderColor.IsEmpty ? DisableBorderColor : Color.FromArgb(128, NormalBorderColor))
                : (state == 2
                    ? (!DownBorderColor.IsEmpty ? DownBorderColor : HoverBorderColor)
                    : (state == 1 ? HoverBorderColor : NormalBorderColor));
            return color.IsEmpty ? NormalBorderColor : color;
        }
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            // Painting is skipped for an empty list and for an index that fails the range check
            // against Items.Count; the list box can request a draw with index -1.
            if (Items.Count > 0 && e.Index.IsClampNeq(-1, Items.Count))
            {
                Rectangle bounds = e.Bounds;
                Graphics graphics = e.Graphics;
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
                if (DpiEx.Scaled) graphics.PixelOffsetMode = PixelOffsetMode.Half;
                // Selected or Checked wins over hover. Hover is true either through HotLight or
                // when the item is under the current cursor position, so invalidations from
                // OnMouseMove repaint the item in hover colors.
                int state = Enabled ? ((e.State & DrawItemState.Selected) == 0 && (e.State & DrawItemState.Checked) == 0
                    ? ((e.State & DrawItemState.HotLight) == 0 && e.Index != IndexFromPoint(PointToClient(MousePosition))
                        ? 0 : 1):2):-1;
                // Border and fill are drawn in one DPI-scaled rounded-rectangle call; the pen and
                // brush are disposed right after it.
                using (var borderPen = new Pen(GetBorderColor(state)))
                using (var backBrush = new SolidBrush(GetBackColor(state)))
                    graphics.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = bounds, CornerRadius = ItemCornerRadius, 
                        ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY,
                        DrawBorder = true, BorderPen = borderPen, DrawBackground = true, BackgroundBrush = backBrush
                    });

                // Text stays on one line, is centered vertically and ends in an ellipsis when it
                // does not fit.
                using (var format = new StringFormat(StringFormat.GenericDefault)
                {
                    LineAlignment = StringAlignment.Center,
                    FormatFlags = StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap,
                    Trimming = StringTrimming.EllipsisCharacter
                })
                using (var foreBrush = new SolidBrush(GetForeColor(state)))
                {
                    var rectangle = bounds;
                    // A negative width inflate narrows the text box by the scaled padding on both
                    // the left and the right.
                    rectangle.Inflate(DpiEx.GetScaledSize(-4, 0));
                    graphics.DrawString(GetItemText(Items[e.Index]), e.Font, foreBrush, rectangle, format);
                }
            }
            // The base call still raises DrawItem, so subscribers can draw over the custom
            // painting.
            base.OnDrawItem(e);
        }

        /// <summary>
        /// Only the previous and new hover items are invalidated. Moving from item 2 to item 3
        /// repaints those two; moving to empty space gives index -1, so only item 2 repaints and
        /// the field becomes -1.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (Items.Count > 0)
            {
                int index = IndexFromPoint(e.Location);
                if (_lastHoverIndex != index)
                {
                    // The range check guards GetItemRectangle, which throws for an index outside
                    // the items.
                    if (_lastHoverIndex.IsClamp(0, Items.Count - 1))
                        Invalidate(GetItemRectangle(_lastHoverIndex));
                    if (index.IsClamp(0, Items.Count - 1))
                        Invalidate(GetItemRectangle(index));
                    _lastHoverIndex = index;
                }
            }
            base.OnMouseMove(e);
        }
        protected override void OnMouseLeave(EventArgs e)
        {
            if (Items.Count > 0 && _lastHoverIndex.IsClamp(0, Items.Count - 1))
                Invalidate(GetItemRectangle(_lastHoverIndex));
            // Resetting to -1 makes the next entry count as a change and repaint.
            _lastHoverIndex = -1;
            base.OnMouseLeave(e);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            // The base call runs first, so MouseClick subscribers handle the click before the
            // drop-down closes.
            base.OnMouseClick(e);
            //如果设置了单击关闭，查找最近父窗口DropDown并关闭
            if (ClickToClose)
            {
                // The walk follows Parent links; with no ToolStripDropDown ancestor it ends at
                // null and nothing closes.
                var parent = Parent;
                while (parent != null && !(parent is ToolStripDropDown)) parent = parent.Parent;

                (parent as ToolStripDropDown)?.Close();
            }
        }

        /// <summary>
        /// OwnerDrawFixed routes all item painting through OnDrawItem at a fixed ItemHeight, and
        /// IntegralHeight false keeps the control's height from snapping to whole rows.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.IntegralHeight = false;
            this.ResumeLayout(false);
        }
    }
}
