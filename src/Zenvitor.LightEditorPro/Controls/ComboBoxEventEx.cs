/*
 * A ComboBox with its own default style key and a TipText string dependency property.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    public class ComboBoxEventEx : ComboBox
    {

        /// <summary>
        /// TipText defaults to an empty string. A change re-measures the parent and re-renders the
        /// control.
        /// </summary>
        public static readonly DependencyProperty TipTextProperty =
            DependencyProperty.Register("TipText", typeof(string), typeof(ComboBoxEventEx),
                new FrameworkPropertyMetadata(string.Empty,
                    FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        static ComboBoxEventEx()
        {
            // Points the default style key at this type, so the control takes its look from a
            // style keyed to ComboBoxEventEx instead of the ComboBox style.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ComboBoxEventEx), new FrameworkPropertyMetadata(typeof(ComboBoxEventEx)));
        }

        public string TipText
        {
            get { return (string)GetValue(TipTextProperty); }
            set { SetValue(TipTextProperty, value); }
        }

        public ComboBoxEventEx()
        {
            SelectionChanged += ComboBoxEventEx_SelectionChanged;
        }

        private void ComboBoxEventEx_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
    }
}
