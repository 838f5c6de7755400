using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>
    /// The sound meter of the recording panels: a grid of columns x rows cells, lit by SetData's
    /// values (0 to 100). One value per column draws a wave; fewer values draw a level across
    /// the columns (IsDefaultWay) or up the rows.
    /// </summary>
    public class AudioSpectrum : FrameworkElement
    {
        private static readonly Brush LitBrush = new SolidColorBrush(Color.FromRgb(0x2E, 0xC9, 0x7E));
        private static readonly Brush DarkBrush = new SolidColorBrush(Color.FromArgb(0x40, 0xFF, 0xFF, 0xFF));
        private int columns = 1;
        private int rows = 1;
        private double[] data = new double[0];

        static AudioSpectrum()
        {
            LitBrush.Freeze();
            DarkBrush.Freeze();
        }

        /// <summary>True: a level lights the columns from the left; false: the rows from the bottom.</summary>
        public bool IsDefaultWay { get; set; } = true;

        public void InitLayout(int columns, int rows)
        {
            this.columns = Math.Max(1, columns);
            this.rows = Math.Max(1, rows);
            InvalidateVisual();
        }

        public void SetData(double[] values)
        {
            data = values ?? new double[0];
            InvalidateVisual();
        }

        protected override void OnRender(DrawingContext dc)
        {
            double w = ActualWidth > 0 ? ActualWidth : Width, h = ActualHeight > 0 ? ActualHeight : Height;
            if (double.IsNaN(w) || double.IsNaN(h) || w <= 0 || h <= 0)
                return;
            double cellW = w / columns, cellH = h / rows;
            double level = data.Length == 0 ? 0 : data.Average() / 100;
            for (int c = 0; c < columns; c++)
            {
                // A wave lights each column up to its own value.
                double columnLevel = data.Length >= columns ? data[c * data.Length / columns] / 100 : level;
                for (int r = 0; r < rows; r++)
                {
                    bool lit = data.Length >= columns || !IsDefaultWay
                        ? rows - r <= Math.Round(columnLevel * rows)
                        : c < Math.Round(level * columns);
                    dc.DrawRectangle(lit ? LitBrush : DarkBrush, null, new Rect(c * cellW + 1, r * cellH + 1, Math.Max(1, cellW - 2), Math.Max(1, cellH - 2)));
                }
            }
        }
    }
}
