/*
 * Draws a bar spectrum on a grid of 3-pixel cells directly in OnRender, with the grid size set by
 * InitLayout. SetData stores an array of values and requests a redraw only when it differs from
 * the stored one; value i becomes a 2-pixel bar in column i, running from a computed top edge down
 * to the bottom. IsDefaultWay chooses between two scalings: values measured against 100 with a
 * split at 50, or against 50 with a split at 25. Nothing is drawn until InitLayout has been given
 * positive row and column counts.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    class AudioSpectrum : Panel
    {
        private List<DrawingVisual> visuals = new List<DrawingVisual>();
        private readonly Brush backBrush = new SolidColorBrush(Color.FromRgb(65, 65, 65));
        private readonly Brush foreBrush = new SolidColorBrush(Color.FromRgb(39, 210, 238));
        private readonly Pen gridPen = new Pen(new SolidColorBrush(Color.FromRgb(34, 34, 34)), 1);
        private int rowCount = 0;
        public int columnCount = 0;
        public bool IsDefaultWay = true;

        public AudioSpectrum()
        {
            // Layout rounding and aliased edges keep the 1-pixel grid lines and 2-pixel bars on
            // whole pixels instead of blurring them with antialiasing.
            UseLayoutRounding = true;
            RenderOptions.SetEdgeMode(this, EdgeMode.Aliased);
        }

        protected override Visual GetVisualChild(int index)
        {
            return visuals[index];
        }

        protected override int VisualChildrenCount => visuals.Count;

        /// <summary>
        /// Non-positive counts are ignored. Passing an empty array to SetData clears the old bars
        /// and always forces a redraw, because a zero-length array never reaches SetData's early
        /// return.
        /// </summary>
        public void InitLayout(int row, int column)
        {
            if (row > 0 && column > 0)
            {
                rowCount = row;
                columnCount = column;
                SetData(new double[] { });
            }
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);

            if (IsDefaultWay)
            {
                // Each cell is 3 pixels square, so 10 rows by 40 columns gives a 120 by 30 pixel
                // area.
                double width = columnCount * 3;
                double height = rowCount * 3;
                if (width <= 0 || height <= 0)
                {
                    return;
                }

                dc.DrawRectangle(backBrush, null, new Rect(0, 0, width, height));
                if (dataValues != null && dataValues.Length > 0)
                {
                    for (var i = 0; i < dataValues.Length; i++)
                    {
                        // A threshold of zero or less draws no bar. Otherwise the top edge gd
                        // moves through 0.764 of the half-height for thresholds 0 to 50 and
                        // through 1.236 of it for 50 to 100, so threshold 100 lands exactly at the
                        // bottom. With height 30, value 80 gives threshold 20 and gd = 15 × 0.4 ×
                        // 0.764 ≈ 4.58, a bar about 25.4 px tall. Value 20 gives threshold 80 and
                        // gd = 11.46 + 15 × 0.6 × 1.236 ≈ 22.58, a bar about 7.4 px tall.
                        double threshold = 100 - dataValues[i];
                        if (threshold > 0)
                        {
                            var cf = threshold > 50 ? (height / 2 * 0.764) : ((height / 2 * (threshold / 50)) * 0.764);
                            var cb = threshold > 50 ? (height / 2 * ((threshold - 50) / 50) * 1.236) : 0;
                            var gd = cf + cb;
                            gd = gd > height ? height : gd;
                            gd = gd < 0 ? 0 : gd;
                            dc.DrawRectangle(foreBrush, null, new Rect(3 * i, gd, 2, height - gd));
                        }
                    }
                }

                // Drawing rowCount + 1 horizontal and columnCount + 1 vertical lines rules both
                // outer edges. The other mode draws one fewer of each and shortens the background
                // by a pixel, leaving the bottom and right edges unruled.
                for (var i = 0; i < rowCount + 1; i++)
                {
                    var overallY = 3 * i;
                    dc.DrawLine(gridPen, new Point(0, overallY), new Point(width, overallY));
                }

                for (var i = 0; i < columnCount + 1; i++)
                {
                    var overallX = 3 * i;
                    dc.DrawLine(gridPen, new Point(overallX, 0), new Point(overallX, height));
                }
            }
            else
            {
                double width = columnCount * 3;
                double height = rowCount * 3;
                if (width <= 0 || height <= 0)
                {
                    return;
                }

                dc.DrawRectangle(backBrush, null, new Rect(0, 0, width, height - 1));
                if (dataValues != null && dataValues.Length > 0)
                {
                    for (var i = 0; i < dataValues.Length; i++)
                    {
                        // This is the same curve with the range halved: the value is measured
                        // against 50 and split at 25. With height 30, value 30 gives threshold 20
                        // and a top edge at 15 × 0.8 × 0.764 ≈ 9.17.
                        double threshold = 50 - dataValues[i];
                        if (threshold > 0)
                        {
                            var cf = threshold > 25 ? (height / 2 * 0.764) : ((height / 2 * (threshold / 25)) * 0.764);
                            var cb = threshold > 25 ? (height / 2 * ((threshold - 25) / 25) * 1.236) : 0;
                            var gd = cf + cb;
                            gd = gd > height ? height : gd;
                            gd = gd < 0 ? 0 : gd;
                            dc.DrawRectangle(foreBrush, null, new Rect(3 * i, gd, 2, height - gd));
                        }
                    }
                }

                for (var i = 0; i < rowCount; i++)
                {
                    var overallY = 3 * i;
                    dc.DrawLine(gridPen, new Point(0, overallY), new Point(width, overallY));
                }

                for (var i = 0; i < columnCount; i++)
                {
                    var overallX = 3 * i;
                    dc.DrawLine(gridPen, new Point(overallX, 0), new Point(overallX, height));
                }
            }
        }

        private double[] dataValues;
        public void SetData(double[] values)
        {
            // The redraw is skipped only when both arrays are non-null, have the same length and
            // match element by element. The early return sits on the last index, so empty arrays
            // always redraw. A null array is stored as is, and only the background and grid are
            // drawn.
            if (values != null && dataValues != null && values.Length == dataValues.Length)
            {
                for (var i = 0; i < values.Length; i++)
                {
                    if (values[i] != dataValues[i])
                    {
                        break;
                    }
                    if (i == values.Length - 1)
                    {
                        return;
                    }
                }
            }
            dataValues = values;
            InvalidateVisual();
        }
    }
}
