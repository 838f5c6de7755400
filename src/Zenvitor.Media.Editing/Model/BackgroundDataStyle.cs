/*
 * Holds the background settings of a styled item: whether it is shown, its opacity (starting at
 * 1.0) and its brush (starting black), each written through the base class's Set helper under its
 * property name. SetPropertyValue copies another instance's three values into this one.
 */
using System.Windows.Media;

namespace Zenvitor.Media.Editing.Model
{
    public class BackgroundDataStyle : NotifyModelBase
    {
        public double BackgroundOpacity
        {
            get => backgroundOpacity;
            set => Set("BackgroundOpacity", ref backgroundOpacity, value);
        }

        double backgroundOpacity = 1.0;

        public SolidColorBrush BackgroundColor
        {
            get => backgroundColor;
            set => Set("BackgroundColor", ref backgroundColor, value);
        }

        SolidColorBrush backgroundColor = Brushes.Black;

        public BackgroundDataStyle()
        {

        }

        public bool ShowBackground
        {
            get => showBackground;
            set => Set("ShowBackground", ref showBackground, value);
        }

        bool showBackground;

        public void SetPropertyValue(BackgroundDataStyle backgroundStyle)
        {
            // A null source only turns the background off; opacity and color keep their current
            // values.
            if (backgroundStyle == null)
            {
                ShowBackground = false;
                return;
            }
            ShowBackground = backgroundStyle.ShowBackground;
            BackgroundOpacity = backgroundStyle.BackgroundOpacity;
            BackgroundColor = backgroundStyle.BackgroundColor;
        }
    }
}
