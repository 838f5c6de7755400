/*
 * Draws a clockwise progress arc into the myCycleProcessBar path, sweeping CurrentValue as a share
 * of TotleValue around a circle of radius 14. Setting CurrentValue runs OnCurrentValueChanged,
 * which passes the new value to the private SetValue overload; that overload picks an end point by
 * quadrant and rebuilds the whole PathGeometry each time. Changing TotleValue alone does not
 * redraw; a new total takes effect on the next CurrentValue change.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// CountDownContorl.xaml 的交互逻辑
    /// </summary>
    public partial class CountDownContorl : UserControl
    {
        public static readonly DependencyProperty TotleValueProperty =
            DependencyProperty.Register("TotleValue", typeof(double), typeof(CountDownContorl),
                                       new FrameworkPropertyMetadata((double)0, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty CurrentValueProperty =
            DependencyProperty.Register("CurrentValue", typeof(double), typeof(CountDownContorl),
                new FrameworkPropertyMetadata((double)0, FrameworkPropertyMetadataOptions.AffectsRender, new System.Windows.PropertyChangedCallback(OnCurrentValueChanged)));

        public CountDownContorl()
        {
            InitializeComponent();
        }

        public double CurrentValue
        {
            get { return (double)GetValue(CurrentValueProperty); }
            set { SetValue(CurrentValueProperty, value); }
        }


        public double TotleValue
        {
            get { return (double)GetValue(TotleValueProperty); }
            set { SetValue(TotleValueProperty, value); }
        }

        private void SetValue(double percent)
        {
            if (TotleValue == 0)
            {
                // A zero total is replaced and written back to the property: with CurrentValue
                // itself, so the arc shows full, or with 100 when both are 0. E.g. CurrentValue 30
                // with TotleValue 0 sets TotleValue to 30 and draws a full circle.
                TotleValue = CurrentValue == 0 ? 100 : CurrentValue;
            }
            double totalAngle = (percent / TotleValue);
            // E.g. 25 of 100 gives 0.25 and 90 degrees; the first branch then ends at (31, 17), a
            // quarter arc.
            double angle = totalAngle * 360;
            double n = 14;
            // The start point (17, 3) is the top of a circle centred at (17, 17), leaving a 3-unit
            // margin; angles run clockwise from there.
            double startx = n + 3;
            double starty = 3;
            double endx = 0;
            double endy = 0;
            bool isLarge = false;
            //second  
            if (angle <= 90)
            {
                double radian = ((90 - angle) * Math.PI) / 180;
                endx = startx + Math.Cos(radian) * n;
                endy = starty + n - Math.Sin(radian) * n;
            }
            else if (angle <= 180)
            {
                double radian = ((angle - 90) * Math.PI) / 180;
                endx = startx + Math.Cos(radian) * n;
                endy = starty + n + Math.Sin(radian) * n;
            }
            else if (angle <= 270)
            {
                // Past 180 degrees the large-arc flag makes ArcSegment take the longer of the two
                // possible arcs between start and end.
                isLarge = true;
                double radian = ((angle - 180) * Math.PI) / 180;
                endx = startx - Math.Sin(radian) * n;
                endy = starty + n + Math.Cos(radian) * n;
            }
            else if (angle < 360)
            {
                isLarge = true;
                double radian = ((angle - 270) * Math.PI) / 180;
                endx = startx - Math.Cos(radian) * n;
                endy = starty + n - Math.Sin(radian) * n;
            }
            else
            {
                isLarge = true;
                // At 360 degrees or more the end point is shifted 0.001 left of the start, because
                // an arc whose end equals its start is not drawn.
                endx = startx - 0.001;
                endy = starty;
            }
            Point endPoint = new Point(endx, endy);
            Size size = new Size(n, n);
            SweepDirection sd = SweepDirection.Clockwise;
            ArcSegment arcSegment =
                    new ArcSegment(endPoint, size, 0, isLarge, sd, true);
            PathSegmentCollection psc = new PathSegmentCollection();
            psc.Add(arcSegment);
            PathFigure pathFigure = new PathFigure();
            pathFigure.StartPoint = new Point(startx, starty);
            pathFigure.Segments = psc;
            PathFigureCollection pfc = new PathFigureCollection();
            pfc.Add(pathFigure);
            PathGeometry pathGeometry = new PathGeometry();
            pathGeometry.Figures = pfc;
            this.myCycleProcessBar.Data = pathGeometry;

        }

        private static void OnCurrentValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            CountDownContorl cp = d as CountDownContorl;
            cp.SetValue(cp.CurrentValue);
        }

    }
}
