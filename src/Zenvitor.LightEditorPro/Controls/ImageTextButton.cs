/*
 * Extends ImageButton with a text label and an Interval, both stored as dependency properties that
 * re-measure the parent and re-render when changed. A default style is keyed to this type.
 */
using System.Windows;

namespace Zenvitor.LightEditorPro.Controls
{
	public class ImageTextButton : ImageButton
	{
		/// <summary>
		/// Defaults to an empty string rather than null.
		/// </summary>
		public static readonly DependencyProperty TextProperty =
			DependencyProperty.Register("Text", typeof(string),
			typeof(ImageTextButton), new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));
		/// <summary>
		/// Defaults to 10. Values are checked by the NonNegativeIntValueValidate callback before
		/// they are stored.
		/// </summary>
		public static readonly DependencyProperty IntervalProperty =
			DependencyProperty.Register("Interval", typeof(double),
			typeof(ImageTextButton), new FrameworkPropertyMetadata((double)10, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender),
										new ValidateValueCallback(NonNegativeIntValueValidate));

		static ImageTextButton()
		{
			// Points default style lookup at a style keyed by ImageTextButton instead of
			// ImageButton's.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageTextButton), new FrameworkPropertyMetadata(typeof(ImageTextButton)));
		}

		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		public double Interval
		{
			get { return (double)GetValue(IntervalProperty); }
			set { SetValue(IntervalProperty, value); }
		}
	}
}
