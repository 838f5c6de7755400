/*
 * A RepeatButton that holds three image sources (normal, hover, pressed), an image size and a
 * light flag as dependency properties. It also has helpers to build a tooltip with a hotkey. The
 * CLR getters fill in missing images: a null hover image falls back to the normal image, and a
 * null pressed image falls back to the resolved hover image. Setting only NormalImage is therefore
 * enough for code that reads these properties. Reads that go straight through GetValue, such as
 * bindings, still see the stored null.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    public class ImageRepeatButton : RepeatButton
    {
        /// <summary>
        /// A change to this flag, which defaults to false, re-measures the parent and re-renders
        /// the button.
        /// </summary>
        public static readonly DependencyProperty IsLightProperty =
            DependencyProperty.Register("IsLight", typeof(bool),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Defaults to 16. Because of the validation callback, setting a negative or NaN value
        /// throws an ArgumentException instead of being stored.
        /// </summary>
        public static readonly DependencyProperty ImageWidthProperty =
            DependencyProperty.Register("ImageWidth", typeof(double),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata((double)16, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender),
                                        new ValidateValueCallback(NonNegativeIntValueValidate));
        public static readonly DependencyProperty ImageHeightProperty =
            DependencyProperty.Register("ImageHeight", typeof(double),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata((double)16, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender),
                                        new ValidateValueCallback(NonNegativeIntValueValidate));

        /// <summary>
        /// The images only affect rendering, not measurement. The image size is set by ImageWidth
        /// and ImageHeight, not by the source.
        /// </summary>
        public static readonly DependencyProperty NormalImageProperty =
            DependencyProperty.Register("NormalImage", typeof(ImageSource),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty HoverImageProperty =
            DependencyProperty.Register("HoverImage", typeof(ImageSource),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty PressedImageProperty =
            DependencyProperty.Register("PressedImage", typeof(ImageSource),
            typeof(ImageRepeatButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));


        static ImageRepeatButton()
        {
            // Makes WPF look up a default style keyed by this type instead of inheriting
            // RepeatButton's style.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageRepeatButton), new FrameworkPropertyMetadata(typeof(ImageRepeatButton)));
        }

        public bool IsLight
        {
            get { return (bool)GetValue(IsLightProperty); }
            set { SetValue(IsLightProperty, value); }
        }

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

        public ImageSource NormalImage
        {
            get { return (ImageSource)GetValue(NormalImageProperty); }
            set { SetValue(NormalImageProperty, value); }
        }

        public ImageSource HoverImage
        {
            get
            {
                // For example, if HoverImage was never set (null) and NormalImage is A, this
                // returns A.
                object o = GetValue(HoverImageProperty);
                return o == null ? (ImageSource)GetValue(NormalImageProperty) : (ImageSource)o;
            }
            set { SetValue(HoverImageProperty, value); }
        }

        public ImageSource PressedImage
        {
            get
            {
                object o = GetValue(PressedImageProperty);
                // Chains through the HoverImage getter, so with only NormalImage set, all three
                // getters return it.
                return o == null ? HoverImage : (ImageSource)o;
            }
            set { SetValue(PressedImageProperty, value); }
        }

        public void SetImages(ImageSource normalImg, ImageSource hoverImg, ImageSource pressedImg)
        {
            // Passing null for hover or pressed stores null, so the getter fallbacks apply to that
            // state.
            NormalImage = normalImg;
            HoverImage = hoverImg;
            PressedImage = pressedImg;
        }

        public void SetButtonTooltipWithHotkey(string text, string hotkey)
        {
            ToolTip = GetButtonTooltipWithHotkey(text, hotkey);
        }
        public string GetButtonTooltipWithHotkey(string text, string hotkey)
        {
            // The hotkey is dropped when it is null, empty or "none" in any letter case. For
            // example, ("Undo", "Ctrl+Z") gives "Undo(Ctrl+Z)", and ("Undo", "NONE") gives "Undo".
            return string.IsNullOrEmpty(hotkey) || hotkey.ToLower() == "none" ? text : string.Format("{0}({1})", text, hotkey);
        }

        /// <summary>
        /// Accepts any double of zero or more, including fractions and positive infinity. NaN fails
        /// because NaN &gt;= 0 is false.
        /// </summary>
        public static bool NonNegativeIntValueValidate(object value)
        {
            double doubleValue = (double)value;
            return doubleValue >= 0;
        }
    }
}
