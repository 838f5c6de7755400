/*
 * A Border with a Showing flag, false by default. Changing the flag makes the parent re-measure
 * and this border re-render, and the border takes its look from a style keyed by its own type.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    public class BorderEx : Border
    {
        public static readonly DependencyProperty ShowingProperty;

        static BorderEx()
        {
            // AffectsParentMeasure lets a containing panel re-run its layout when Showing flips.
            ShowingProperty = DependencyProperty.Register("Showing", typeof(bool), typeof(BorderEx), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

            DefaultStyleKeyProperty.OverrideMetadata(typeof(BorderEx), new FrameworkPropertyMetadata(typeof(BorderEx)));
        }

        public bool Showing
        {
            get
            {
                return (bool)GetValue(ShowingProperty);
            }
            set
            {
                SetValue(ShowingProperty, value);
            }
        }
    }
}
