/*
 * A Slider with an extra VolumeValue number that redraws the control when it changes, and that
 * looks up its default style by its own type instead of Slider's.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    public class VolumeSlider : Slider
    {
        public static readonly DependencyProperty VolumeValueProperty;

        static VolumeSlider()
        {
            VolumeValueProperty = DependencyProperty.Register("VolumeValue", typeof(double), typeof(VolumeSlider),
                new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

            // Without this override the control would keep using Slider's default template.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(VolumeSlider),
                new FrameworkPropertyMetadata(typeof(VolumeSlider)));
        }

        public double VolumeValue
        {
            get
            {
                return (double)GetValue(VolumeValueProperty);
            }
            set
            {
                SetValue(VolumeValueProperty, value);
            }
        }
    }
}
