/*
 * Paints a fixed palette of small color swatches beside a larger indicator of SelectedColor.
 * LoadColors builds a rectangle-to-color map once. Mouse moves track the hovered swatch for a
 * highlight border. A click picks the swatch under the last mouse position or, on the indicator,
 * opens a ColorDialog between BeginChoosingColor and EndChoosingColor. Changing SelectedColor
 * repaints the indicator and raises PropertyChanged. Any assigned Size is replaced by the scaled
 * WIDTH x HEIGHT.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Controls
{
    public class ToolStripColorBox : ToolStripLabel, INotifyPropertyChanged 
    {
        private System.ComponentModel.IContainer components;

        private static readonly int WIDTH = DpiProcessor.GetScaledValue(230, ScaleXY.X);
        private static readonly int HEIGHT = DpiProcessor.GetScaledValue(32, ScaleXY.Y);
        private Color selectedColor = Color.White;
        /// <summary>
        /// Filled once by LoadColors. The keys are item-space rectangles that serve both for
        /// painting and for hit testing.
        /// </summary>
        private Dictionary<Rectangle, Color> colorRects = new Dictionary<Rectangle, Color>();
        /// <summary>
        /// Last mouse position. OnClick relies on it because click arguments carry no location.
        /// </summary>
        private Point currentMousePos = Point.Empty;
        private Rectangle currentRect = Rectangle.Empty;

        /// <summary>
        /// The indicator square sits left of the palette, ending before the first swatch column.
        /// </summary>
        private Rectangle colorIndicatorRect = new Rectangle(DpiProcessor.GetScaledPoint(4, 4), DpiProcessor.GetScaledSize(24, 24));

        /// <summary>
        /// Empty default handlers mean raising these events never meets a null delegate.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        public event EventHandler BeginChoosingColor = delegate { };
        public event EventHandler EndChoosingColor = delegate { };

        public ToolStripColorBox()
        {
            InitializeComponent();

            LoadColors();
            // The field starts as White, so this assignment differs and raises the change
            // notification.
            SelectedColor = Color.Red;
        }

        public Color SelectedColor
        {
            get
            {
                return selectedColor;
            }
            set
            {
                if (selectedColor != value)
                {
                    selectedColor = value;
                    OnSelectedColorChangled();
                }
            }
        }

        public override Size Size
        {
            get
            {
                return base.Size;
            }
            set
            {
                // The incoming value is ignored, so the item always stays at its fixed scaled
                // size.
                base.Size = new Size(WIDTH, HEIGHT);
            }
        }

        protected override void OnClick(EventArgs e)
        {
            // Swatch hits and the indicator hit are checked separately.
            foreach (var rect in colorRects.Keys)
            {
                if (rect.Contains(currentMousePos))
                {
                    SelectedColor = colorRects[rect];
                    break;
                }
            }

            if (colorIndicatorRect.Contains(currentMousePos))
            {
                BeginChoosingColor(this, EventArgs.Empty);

                // Cancelling returns the old color, which equals the current one, so no change is
                // raised.
                SelectedColor = GetColorFromDialog(SelectedColor);

                EndChoosingColor(this, EventArgs.Empty);
            }
            base.OnClick(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            currentMousePos = e.Location;
            var oldRect = currentRect;

            bool bFindCurRect = false;
            foreach (var rect in colorRects.Keys)
            {
                if (rect.Contains(currentMousePos))
                {
                    currentRect = rect;
                    bFindCurRect = true;
                    break;
                }
            }
            if (bFindCurRect == false)
                currentRect = Rectangle.Empty;

            // Repaints only when the hovered swatch changes, not on every mouse move.
            if (currentRect != oldRect)
                this.Invalidate();

            base.OnMouseMove(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            currentRect = Rectangle.Empty;
            this.Invalidate();

            base.OnMouseLeave(e);
        }

        protected override void OnPaint(PaintEventArgs e) 
        {
            base.OnPaint(e);

            DrawColors(e.Graphics);


            // The outline sits one pixel outside the fill. For rectangle 36,4,10,10 it runs from
            // 35,3 to 46,14, framing the filled pixels 36 to 45.
            int outRectangleBorderWidth = 1;
            using (SolidBrush brush = new SolidBrush(selectedColor))
            {
                e.Graphics.DrawRectangle(colorIndicatorBorderPen, new Rectangle(colorIndicatorRect.X - outRectangleBorderWidth,
                    colorIndicatorRect.Y - outRectangleBorderWidth, colorIndicatorRect.Width + outRectangleBorderWidth, colorIndicatorRect.Height + outRectangleBorderWidth));

                e.Graphics.FillRectangle(brush, colorIndicatorRect);
            }

            // Drawn after the palette, so the white highlight covers that swatch's gray border.
            if (currentRect != Rectangle.Empty) {
                var curRect = new Rectangle(currentRect.Left - outRectangleBorderWidth, currentRect.Top - outRectangleBorderWidth, currentRect.Width + outRectangleBorderWidth, currentRect.Height + outRectangleBorderWidth);
                e.Graphics.DrawRectangle(curRectBorderPen, curRect);
            }
        }

        #region 业务

        private void DrawColors(Graphics g)
        {
            if (colorRects != null)
            {
                int outRectangleBorderWidth = 1;

                foreach (var kvp in colorRects)
                {
                    var rect = kvp.Key;
                    using (var brush = new SolidBrush(kvp.Value))
                    {
                        g.DrawRectangle(notCurRectBorderPen, new Rectangle(rect.X - outRectangleBorderWidth, rect.Y - outRectangleBorderWidth, rect.Width + outRectangleBorderWidth, rect.Height + outRectangleBorderWidth));
                        g.FillRectangle(brush, rect);
                    }
                }
            }
        }

        

        /// <summary>
        /// Places Black on the top row and White on the bottom row of the first column. It then
        /// adds every combination of levels 0, 128 and 255, skipping the three grays where all
        /// channels match. That gives 24 more colors and 26 swatches in 13 columns.
        /// </summary>
        private void LoadColors() 
        {
            var startOffset = DpiProcessor.GetScaledValue(36, ScaleXY.X);
            var scaledY = DpiProcessor.GetScaledValue(4, ScaleXY.Y);
            var offsetY = DpiProcessor.GetScaledValue(18, ScaleXY.Y);
            var rectSize = DpiProcessor.GetScaledSize(10, 10);

            // 最左侧靠前的2个颜色
            colorRects.Add(new Rectangle(startOffset, scaledY, rectSize.Width, rectSize.Height), Color.Black);
            colorRects.Add(new Rectangle(startOffset, offsetY, rectSize.Width, rectSize.Height), Color.White);
            var idx = colorRects.Count;
            var levels = new int[] { 0, 128, 255 };

            for (int i = 0; i < levels.Length; i++) 
            {
                var red = levels[i];

                for (int j = 0; j < levels.Length; j++) 
                {
                    var green = levels[j];

                    for (int k = 0; k < levels.Length; k++) 
                    {
                        var blue = levels[k];

                        // 后面几次不用再记录黑白两色了
                        if (red == green && green == blue)
                            continue;

                        // Even indices go on the top row and odd ones on the bottom row, in column
                        // idx/2. Columns are (offsetY - scaledY) apart. Unscaled, idx 2 lands at
                        // 50,4 and idx 3 at 50,18.
                        var offsetX = startOffset + (idx % 2 == 0 ? idx / 2 : (idx - 1) / 2) * (offsetY - scaledY);
                        var curOffsetY = idx % 2 == 0 ? scaledY : offsetY;
                        colorRects.Add(new Rectangle(offsetX, curOffsetY, rectSize.Width, rectSize.Height), Color.FromArgb(red, green, blue));
                        idx++;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the old color unless the dialog closes with OK.
        /// </summary>
        private Color GetColorFromDialog(Color oldColor)
        {
            using (ColorDialog dialog = new ColorDialog())
            {
                dialog.Color = oldColor;
                if (dialog.ShowDialog() == DialogResult.OK)
                    return dialog.Color;
            }
            return oldColor;
        }

        private void OnSelectedColorChangled()
        {
            // Only the indicator area is repainted, because the swatches do not depend on the
            // selection.
            this.Invalidate(colorIndicatorRect);
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs("SelectedColor"));
            }
        }

        #endregion

        #region 设计器代码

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

        #region 静态变量

        /// <summary>
        /// Static pens shared by all instances.
        /// </summary>
        private static Pen notCurRectBorderPen = new Pen(Color.FromArgb(255, 170, 170, 170));
        private static Pen curRectBorderPen = Pens.White;
        private static Pen colorIndicatorBorderPen = Pens.White;

        #endregion
    }
}
