/*
 * Holds a volume value with minimum and maximum bounds as dependency properties for the control's
 * default style to draw. The class stores each value as given, without clamping VolumeValue into
 * the range, and all three start at 0.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    internal class SoundBox : Control
    {
        /// <summary>
        /// AffectsRender makes any change to these values invalidate the control's rendering.
        /// </summary>
        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register("Maximum",
            typeof (double), typeof (SoundBox),
            new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register("Minimum",
            typeof (double), typeof (SoundBox),
            new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty VolumeValueProperty = DependencyProperty.Register("VolumeValue",
            typeof (double), typeof (SoundBox),
            new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Overriding the style key lets a theme style keyed to SoundBox supply the template.
        /// </summary>
        static SoundBox()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof (SoundBox), new FrameworkPropertyMetadata(typeof (SoundBox)));
        }

        public double Maximum
        {
            get { return (double)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }

        public double Minimum
        {
            get { return (double)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        public double VolumeValue
        {
            get { return (double)GetValue(VolumeValueProperty); }
            set { SetValue(VolumeValueProperty, value); }
        }

    }
}
