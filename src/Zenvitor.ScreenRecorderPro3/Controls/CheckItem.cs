/*
 * A templated control that takes its look from a default style keyed to its own type and holds a
 * check state and a label. Each left-button press inverts IsChecked after the base handler has
 * run. A change to either property redraws the control, and a Text change also remeasures its
 * parent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class CheckItem : Control
    {
        public static readonly DependencyProperty IsCheckedProperty
            = DependencyProperty.Register("IsChecked", typeof(bool), typeof(CheckItem),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty TextProperty
            = DependencyProperty.Register("Text", typeof(string), typeof(CheckItem),
                new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        static CheckItem()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(CheckItem), 
                new FrameworkPropertyMetadata(typeof(CheckItem)));
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // The toggle runs on every press, so two quick presses leave the state where it
            // started.
            this.IsChecked = !this.IsChecked;
        }
    }
}
