/*
 * A ComboBox subclass that adds two dependency properties for its template, a vertical offset that
 * defaults to 0 and a background corner radius that defaults to square corners, and takes its look
 * from a default style keyed to its own type.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class ComboBoxEx : ComboBox
    {
        /// <summary>
        /// A change to either value remeasures the parent and redraws the control; this class only
        /// stores the values, so their visible effect comes from the style's template.
        /// </summary>
        public static readonly DependencyProperty VerticalOffsetProperty
                                            = DependencyProperty.Register("VerticalOffset", typeof(double), typeof(ComboBoxEx),
                                                new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsParentMeasure
                                                    | FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty BackgroundCornerRadiusProperty
                                    = DependencyProperty.Register("BackgroundCornerRadius", typeof(CornerRadius), typeof(ComboBoxEx),
                                        new FrameworkPropertyMetadata(new CornerRadius(0, 0, 0, 0), FrameworkPropertyMetadataOptions.AffectsParentMeasure
                                            | FrameworkPropertyMetadataOptions.AffectsRender));

        public double VerticalOffset
        {
            get { return (double)GetValue(VerticalOffsetProperty); }
            set { SetValue(VerticalOffsetProperty, value); }
        }


        public CornerRadius BackgroundCornerRadius
        {
            get { return (CornerRadius)GetValue(BackgroundCornerRadiusProperty); }
            set { SetValue(BackgroundCornerRadiusProperty, value); }
        }

        static ComboBoxEx()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ComboBoxEx),
                new FrameworkPropertyMetadata(typeof(ComboBoxEx)));
        }
    }
}
