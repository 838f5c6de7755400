/*
 * Draws a time ruler. On each render it sets Maximum to the control width divided by
 * EditeOperate.Instance.FrameRate, then places ticks from Minimum in steps of TickFrequency. Each
 * tick is a full-height vertical line with an hh:mm:ss label beside it near the bottom.
 * OnPropertyChanged requests a redraw when the range, width or tick frequency changes.
 */
using System;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows;
using Zenvitor.Media.Editing;
using System.Windows.Media.Animation;
using System.Globalization;

namespace Zenvitor.LightEditorPro.Controls
{
    public class TimeTickBar : TickBar
    {
        protected override void OnRender(System.Windows.Media.DrawingContext dc)
        {
            Size actualSize = new Size(ActualWidth, ActualHeight);
            // Maximum is recalculated from the current width on every render, so the scale follows
            // the control's size rather than a bound value.
            Maximum = actualSize.Width / EditeOperate.Instance.FrameRate;
            bool drawEndLabel = false;
            // Counts the ticks after the first one, leaving out any tick within half a step of
            // Maximum, with a minimum of one. Width 1000 at frame rate 25 gives Maximum 40; with
            // Minimum 0 and TickFrequency 5, (40 − 2.5) / 5 truncates to 7, so eight ticks are
            // labelled 00:00:00 to 00:00:35.
            int tickCount = (int)((Maximum - Minimum - TickFrequency / 2) / TickFrequency);
            if (tickCount == 0)
            {
                tickCount = 1;
            }
            // Pixels between ticks: 1000 × 5 / 40 = 125 in that example, which puts the last tick
            // at 875.
            double tickSpacing = (actualSize.Width * TickFrequency) / (Maximum - Minimum);
            string str = "";
            FormattedText text = null;
            double tickX = 0.0;
            for (int i = 0; i <= tickCount; i++)
            {
                // Because drawEndLabel is never set, this end-label branch is never taken and every
                // tick uses the regular branch.
                if ((i == tickCount) && drawEndLabel)
                {
                    str = TimeSpan.FromSeconds(Maximum).ToString(@"hh\:mm\:ss");
                    Color color = (Color)ColorConverter.ConvertFromString("#A2AABA");
                    Brush foreground = new SolidColorBrush(color);
                    text = new FormattedText(str, CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, new Typeface("Verdana"), 10.0, foreground);
                    tickX = actualSize.Width;
                    Pen pen = new Pen(foreground, 1.0);
                    if (pen.CanFreeze)
                    {
                        pen.Freeze();
                    }
                    dc.DrawText(text, new Point((tickX + 3.0), (actualSize.Height - 10.0)));
                    dc.DrawLine(pen, new Point((tickX + 1.0), 0.0), new Point((tickX + 1.0), actualSize.Height));
                }
                else
                {
                    // Labels count seconds from Minimum; this format shows only the hours
                    // component, so days are not displayed.
                    str = TimeSpan.FromSeconds(Minimum + TickFrequency * i).ToString(@"hh\:mm\:ss");

                    Color color2 = (Color)ColorConverter.ConvertFromString("#A2AABA");
                    Brush brush2 = new SolidColorBrush(color2);
                    text = new FormattedText(str, CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, new Typeface("Verdana"), 10.0, brush2);
                    tickX = tickSpacing * i;
                    Pen pen2 = new Pen(brush2, 1.0);
                    if (pen2.CanFreeze)
                    {
                        pen2.Freeze();
                    }
                    if (tickX == 0.0)
                    {
                        dc.DrawText(text, new Point((tickX + 3.0), (actualSize.Height - 10.0)));
                        dc.DrawLine(pen2, new Point(tickX+1.0, 0.0), new Point((tickX + 1.0), actualSize.Height));
                    }
                    else
                    {
                        // The label sits 3 px right of the tick and 10 px above the bottom edge,
                        // and the line spans the full height at tickX + 1.
                        dc.DrawText(text, new Point((tickX + 3.0), (actualSize.Height - 10.0)));

                        dc.DrawLine(pen2, new Point(tickX + 1.0, 0.0), new Point((tickX + 1.0), actualSize.Height));
                    }
                }
            }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            string name;
            // Redraws when the range, width or tick spacing changes, because every tick position
            // and label depends on them.
            if (((name = e.Property.Name) != null) && ((((name == "Minimum") || (name ==  "Maximum")) || (name ==  "Width")) || (name ==  "TickFrequency")))
            {
                this.InvalidateVisual();
            }
        }
    }

}
