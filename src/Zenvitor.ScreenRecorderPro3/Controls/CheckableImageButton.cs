/*
 * A Button with a templated look that holds three image states, two state background colours, an
 * image size and a check flag as dependency properties for its default style to bind to. When read
 * through the CLR properties, PressedImage falls back to HoverImage and then to NormalImage, so a
 * caller may set only NormalImage. SetImages assigns all three images in one call. A validation
 * callback refuses negative image sizes when they are set.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class CheckableImageButton : Button
    {
        /// <summary>
        /// ImageWidth and ImageHeight default to 16 and pass every value through
        /// NonNegativeIntValueValidate, so setting -1 makes SetValue throw ArgumentException
        /// instead of storing the value.
        /// </summary>
        public static readonly DependencyProperty ImageWidthProperty
            = DependencyProperty.Register("ImageWidth", typeof(double), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(16.0, FrameworkPropertyMetadataOptions.AffectsParentMeasure
                    | FrameworkPropertyMetadataOptions.AffectsRender), NonNegativeIntValueValidate);

        public static readonly DependencyProperty ImageHeightProperty
            = DependencyProperty.Register("ImageHeight", typeof(double), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(16.0, FrameworkPropertyMetadataOptions.AffectsParentMeasure
                    | FrameworkPropertyMetadataOptions.AffectsRender), NonNegativeIntValueValidate);

        /// <summary>
        /// The default hover and pressed backgrounds are fixed RGB colours, fully opaque because
        /// FromRgb sets alpha to 255.
        /// </summary>
        public static readonly DependencyProperty HoverBackgroundColorProperty
            = DependencyProperty.Register("HoverBackgroundColor", typeof(Color), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(System.Windows.Media.Color.FromRgb(0x40, 0x61, 0x7A),
                    FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty DownBackgroundColorProperty
            = DependencyProperty.Register("DownBackgroundColor", typeof(Color), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(System.Windows.Media.Color.FromRgb(0x41, 0x4C, 0x54),
                    FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty NormalImageProperty
            = DependencyProperty.Register("NormalImage", typeof(ImageSource), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty HoverImageProperty
            = DependencyProperty.Register("HoverImage", typeof(ImageSource), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty PressedImageProperty
            = DependencyProperty.Register("PressedImage", typeof(ImageSource), typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Only this property stores the check state, and nothing in this class toggles it, so a
        /// click changes it only if the template or a caller does.
        /// </summary>
        public static readonly DependencyProperty IsCheckedProperty
            = DependencyProperty.Register("IsChecked", typeof(bool), typeof(CheckableImageButton), 
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        public double ImageWidth
        {
            get { return (double)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }

        public double ImageHeight
        {
            get { return (double)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }

        public Color HoverBackgroundColor
        {
            get { return (Color)GetValue(HoverBackgroundColorProperty); }
            set { SetValue(HoverBackgroundColorProperty, value); }
        }

        public Color DownBackgroundColor
        {
            get { return (Color)GetValue(DownBackgroundColorProperty); }
            set { SetValue(DownBackgroundColorProperty, value); }
        }

        public ImageSource NormalImage
        {
            get { return (ImageSource)GetValue(NormalImageProperty); }
            set { SetValue(NormalImageProperty, value); }
        }

        public ImageSource HoverImage
        {
            // The fallback happens only in this getter; a binding to HoverImageProperty, or a
            // direct GetValue call, still sees null when no hover image was set.
            get { return (ImageSource)GetValue(HoverImageProperty) ?? (ImageSource)GetValue(NormalImageProperty); }
            set { SetValue(HoverImageProperty, value); }
        }

        public ImageSource PressedImage
        {
            // With only NormalImage set this returns NormalImage; with NormalImage and HoverImage
            // set it returns HoverImage.
            get { return (ImageSource)GetValue(PressedImageProperty) ?? (ImageSource)GetValue(HoverImageProperty) ?? (ImageSource)GetValue(NormalImageProperty); }
            set { SetValue(PressedImageProperty, value); }
        }

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        static CheckableImageButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CheckableImageButton),
                new FrameworkPropertyMetadata(typeof(CheckableImageButton)));
        }

        /// <summary>
        /// A null argument stores null, which the HoverImage and PressedImage getters then replace
        /// with the next image down the chain.
        /// </summary>
        public void SetImages(ImageSource imgNormal, ImageSource imgHover, ImageSource imgPressed)
        {
            this.NormalImage = imgNormal;
            this.HoverImage = imgHover;
            this.PressedImage = imgPressed;
        }

        private static bool NonNegativeIntValueValidate(object value)
        {
            // The boxed value is a double; NaN fails the comparison and is rejected like any
            // negative number, while zero passes.
            return (double)value >= 0;
        }
    }
}
