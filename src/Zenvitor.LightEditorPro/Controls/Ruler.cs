using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// The time ruler over a track: a tick every second (labelled every Interval seconds) along
    /// Duration seconds drawn over the full width. Pressing or dragging on it moves Position
    /// (seconds); while the user drags, auto-fitting of the track is off.
    /// </summary>
    public class Ruler : FrameworkElement
    {
        public static readonly DependencyProperty DurationProperty =
            DependencyProperty.Register("Duration", typeof(double), typeof(Ruler), new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty PositionProperty =
            DependencyProperty.Register("Position", typeof(double), typeof(Ruler), new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty IntervalProperty =
            DependencyProperty.Register("Interval", typeof(int), typeof(Ruler), new FrameworkPropertyMetadata(5, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty ForegroundProperty =
            TextElement.ForegroundProperty.AddOwner(typeof(Ruler), new FrameworkPropertyMetadata(Brushes.Gray, FrameworkPropertyMetadataOptions.AffectsRender));

        private bool isDraging;

        public double Duration { get { return (double)GetValue(DurationProperty); } set { SetValue(DurationProperty, value); } }
        public double Position { get { return (double)GetValue(PositionProperty); } set { SetValue(PositionProperty, value); } }
        public int Interval { get { return (int)GetValue(IntervalProperty); } set { SetValue(IntervalProperty, value); } }
        public Brush Foreground { get { return (Brush)GetValue(ForegroundProperty); } set { SetValue(ForegroundProperty, value); } }

        /// <summary>The viewer the ruler's track scrolls in.</summary>
        public ScrollViewer ScrollViewer { get; set; }

        /// <summary>Told the name of a changed state ("IsDraging").</summary>
        public Action<string> PropertyChanged;

        /// <summary>False while the user drags on the ruler, true again when released.</summary>
        public event Action<bool> SetSetAutoFitting;

        public bool IsDraging
        {
            get { return isDraging; }
            private set
            {
                isDraging = value;
                PropertyChanged?.Invoke(nameof(IsDraging));
            }
        }

        protected override void OnRender(DrawingContext dc)
        {
            dc.DrawRectangle(Brushes.Transparent, null, new Rect(RenderSize));
            if (Duration <= 0 || ActualWidth <= 0) return;
            var perSecond = ActualWidth / Duration;
            var pen = new Pen(Foreground, 1);
            var dpi = VisualTreeHelper.GetDpi(this).PixelsPerDip;
            for (int s = 0; s <= (int)Duration; s++)
            {
                var x = s * perSecond;
                var labelled = Interval > 0 && s % Interval == 0;
                dc.DrawLine(pen, new Point(x, ActualHeight), new Point(x, ActualHeight - (labelled ? 8 : 4)));
                if (labelled)
                {
                    var text = new FormattedText(TimeSpan.FromSeconds(s).ToString(@"mm\:ss"), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface("Arial"), 10, Foreground, dpi);
                    dc.DrawText(text, new Point(x + 2, 0));
                }
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            CaptureMouse();
            SetSetAutoFitting?.Invoke(false);
            IsDraging = true;
            MoveTo(e.GetPosition(this).X);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (IsDraging) MoveTo(e.GetPosition(this).X);
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            ReleaseMouseCapture();
            IsDraging = false;
            SetSetAutoFitting?.Invoke(true);
        }

        private void MoveTo(double x)
        {
            if (ActualWidth > 0)
                Position = Math.Max(0, Math.Min(Duration, x / ActualWidth * Duration));
        }
    }
}
