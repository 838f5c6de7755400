using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>A button drawn as an image, with another image while hovered or pressed (see Themes/Generic.xaml).</summary>
    public class ImageButton : Button
    {
        public static readonly DependencyProperty ImageProperty =
            DependencyProperty.Register("Image", typeof(ImageSource), typeof(ImageButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty HoverImageProperty =
            DependencyProperty.Register("HoverImage", typeof(ImageSource), typeof(ImageButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty PressedImageProperty =
            DependencyProperty.Register("PressedImage", typeof(ImageSource), typeof(ImageButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty ImageWidthProperty =
            DependencyProperty.Register("ImageWidth", typeof(double), typeof(ImageButton), new FrameworkPropertyMetadata(16d, FrameworkPropertyMetadataOptions.AffectsMeasure), NonNegativeIntValueValidate);
        public static readonly DependencyProperty ImageHeightProperty =
            DependencyProperty.Register("ImageHeight", typeof(double), typeof(ImageButton), new FrameworkPropertyMetadata(16d, FrameworkPropertyMetadataOptions.AffectsMeasure), NonNegativeIntValueValidate);

        static ImageButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageButton), new FrameworkPropertyMetadata(typeof(ImageButton)));
        }

        public ImageSource Image { get { return (ImageSource)GetValue(ImageProperty); } set { SetValue(ImageProperty, value); } }
        public ImageSource HoverImage { get { return (ImageSource)GetValue(HoverImageProperty); } set { SetValue(HoverImageProperty, value); } }
        public ImageSource PressedImage { get { return (ImageSource)GetValue(PressedImageProperty); } set { SetValue(PressedImageProperty, value); } }
        public double ImageWidth { get { return (double)GetValue(ImageWidthProperty); } set { SetValue(ImageWidthProperty, value); } }
        public double ImageHeight { get { return (double)GetValue(ImageHeightProperty); } set { SetValue(ImageHeightProperty, value); } }

        public static readonly DependencyProperty IsLightProperty =
            DependencyProperty.Register("IsLight", typeof(bool), typeof(ImageButton), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>Shown highlighted (its popup is open).</summary>
        public bool IsLight { get { return (bool)GetValue(IsLightProperty); } set { SetValue(IsLightProperty, value); } }

        /// <summary>A size must be a number not below 0.</summary>
        protected static bool NonNegativeIntValueValidate(object value)
        {
            return value is double d && !double.IsNaN(d) && d >= 0;
        }
    }

    /// <summary>An image button with its caption after the image.</summary>
    public class TextImageButton : ImageTextButton
    {
    }

    public class CheckBoxEx : CheckBox
    {
        public static readonly DependencyProperty ImageProperty =
            DependencyProperty.Register("Image", typeof(ImageSource), typeof(CheckBoxEx), new PropertyMetadata(null));
        public static readonly DependencyProperty CheckedImageProperty =
            DependencyProperty.Register("CheckedImage", typeof(ImageSource), typeof(CheckBoxEx), new PropertyMetadata(null));

        public ImageSource Image { get { return (ImageSource)GetValue(ImageProperty); } set { SetValue(ImageProperty, value); } }
        public ImageSource CheckedImage { get { return (ImageSource)GetValue(CheckedImageProperty); } set { SetValue(CheckedImageProperty, value); } }
    }

    /// <summary>A radio button with a caption (Text) beside its mark.</summary>
    public class RadioButtonEx : RadioButton
    {
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(RadioButtonEx), new PropertyMetadata("", (d, e) => ((RadioButtonEx)d).Content = e.NewValue));

        public string Text { get { return (string)GetValue(TextProperty); } set { SetValue(TextProperty, value); } }
    }

    /// <summary>A list whose wheel scrolls its parent when it cannot scroll itself.</summary>
    public class ListBoxEx : ListBox
    {
        protected override void OnPreviewMouseWheel(MouseWheelEventArgs e)
        {
            base.OnPreviewMouseWheel(e);
            var viewer = FindScrollViewer(this);
            if (!e.Handled && (viewer == null || viewer.ScrollableHeight == 0) && Parent is UIElement parent)
            {
                e.Handled = true;
                parent.RaiseEvent(new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) { RoutedEvent = MouseWheelEvent, Source = this });
            }
        }

        internal static ScrollViewer FindScrollViewer(DependencyObject element)
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                var child = VisualTreeHelper.GetChild(element, i);
                var found = child as ScrollViewer ?? FindScrollViewer(child);
                if (found != null) return found;
            }
            return null;
        }
    }

    /// <summary>A list laid out horizontally (the subtitle track).</summary>
    public class ListBox2Ex : ListBoxEx
    {
        public ListBox2Ex()
        {
            ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(VirtualizingStackPanel)) { });
            ItemsPanel.VisualTree.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
        }
    }

    /// <summary>A text box for a number; Value follows the text and is kept between MinValue and MaxValue.</summary>
    public class TextBoxDouble : TextBox
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double), typeof(TextBoxDouble), new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((TextBoxDouble)d).ShowValue()));
        public static readonly DependencyProperty MinValueProperty =
            DependencyProperty.Register("MinValue", typeof(double), typeof(TextBoxDouble), new PropertyMetadata(double.MinValue));
        public static readonly DependencyProperty MaxValueProperty =
            DependencyProperty.Register("MaxValue", typeof(double), typeof(TextBoxDouble), new PropertyMetadata(double.MaxValue));

        public double Value { get { return (double)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }
        public double MinValue { get { return (double)GetValue(MinValueProperty); } set { SetValue(MinValueProperty, value); } }
        public double MaxValue { get { return (double)GetValue(MaxValueProperty); } set { SetValue(MaxValueProperty, value); } }

        protected override void OnPreviewTextInput(TextCompositionEventArgs e)
        {
            e.Handled = e.Text.Length > 0 && !char.IsDigit(e.Text[0]) && e.Text != CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator && e.Text != "-";
            base.OnPreviewTextInput(e);
        }

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);
            if (double.TryParse(Text, out var value))
                Value = Math.Max(MinValue, Math.Min(MaxValue, value));
            ShowValue();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Key == Key.Enter) OnLostFocus(new RoutedEventArgs());
        }

        private void ShowValue()
        {
            Text = Value.ToString(CultureInfo.CurrentCulture);
        }
    }

    /// <summary>A popup that stays open while the pointer is over it (IsInPop).</summary>
    public class PopupEx : Popup
    {
        public static readonly DependencyProperty IsInPopProperty =
            DependencyProperty.Register("IsInPop", typeof(bool), typeof(PopupEx), new PropertyMetadata(false, (d, e) => ((PopupEx)d).StaysOpen = (bool)e.NewValue));

        public bool IsInPop { get { return (bool)GetValue(IsInPopProperty); } set { SetValue(IsInPopProperty, value); } }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            IsInPop = true;
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            IsInPop = false;
        }
    }

    /// <summary>A popup shown while the pointer hovers its owner or itself.</summary>
    public class PopupHoverEx : PopupEx
    {
    }

    /// <summary>Markdown text (the AI answers and summaries), shown by the served Markdig.Wpf viewer.</summary>
    public class MardownViewerEx : Markdig.Wpf.MarkdownViewer
    {
    }

    /// <summary>
    /// An image that plays a GIF (Source of a .gif: its frames in a loop) and lets go of the frames
    /// when unloaded.
    /// </summary>
    public class DisposableGifImage : Image
    {
        public static readonly DependencyProperty GifSourceProperty =
            DependencyProperty.Register("GifSource", typeof(Uri), typeof(DisposableGifImage), new PropertyMetadata(null, (d, e) => ((DisposableGifImage)d).Start()));

        public Uri GifSource { get { return (Uri)GetValue(GifSourceProperty); } set { SetValue(GifSourceProperty, value); } }

        public DisposableGifImage()
        {
            Loaded += (s, e) => Start();
            Unloaded += (s, e) => Stop();
        }

        private void Start()
        {
            Stop();
            if (GifSource == null || !IsLoaded) return;
            try
            {
                var decoder = new GifBitmapDecoder(GifSource, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad);
                var animation = new ObjectAnimationUsingKeyFrames { RepeatBehavior = RepeatBehavior.Forever, Duration = TimeSpan.FromMilliseconds(100 * decoder.Frames.Count) };
                for (int i = 0; i < decoder.Frames.Count; i++)
                    animation.KeyFrames.Add(new DiscreteObjectKeyFrame(decoder.Frames[i], KeyTime.FromTimeSpan(TimeSpan.FromMilliseconds(100 * i))));
                BeginAnimation(SourceProperty, animation);
            }
            catch (Exception)
            {
            }
        }

        public void Stop()
        {
            BeginAnimation(SourceProperty, null);
            Source = null;
        }
    }

    /// <summary>A text box that finds and replaces FindText (FindAndReplace window).</summary>
    public class FindReplaceTextBox : TextBox
    {
        public static readonly DependencyProperty FindTextProperty =
            DependencyProperty.Register("FindText", typeof(string), typeof(FindReplaceTextBox), new PropertyMetadata(""));
        public static readonly DependencyProperty ReplaceTextProperty =
            DependencyProperty.Register("ReplaceText", typeof(string), typeof(FindReplaceTextBox), new PropertyMetadata(""));

        public string FindText { get { return (string)GetValue(FindTextProperty); } set { SetValue(FindTextProperty, value); } }
        public string ReplaceText { get { return (string)GetValue(ReplaceTextProperty); } set { SetValue(ReplaceTextProperty, value); } }

        /// <summary>Selects the next (or previous) FindText from the caret, wrapping round; false when there is none.</summary>
        public bool Find(bool forward)
        {
            if (string.IsNullOrEmpty(FindText) || string.IsNullOrEmpty(Text)) return false;
            int index = forward
                ? Text.IndexOf(FindText, Math.Min(SelectionStart + SelectionLength, Text.Length), StringComparison.CurrentCultureIgnoreCase)
                : (SelectionStart > 0 ? Text.LastIndexOf(FindText, SelectionStart - 1, StringComparison.CurrentCultureIgnoreCase) : -1);
            if (index < 0)
                index = forward ? Text.IndexOf(FindText, StringComparison.CurrentCultureIgnoreCase) : Text.LastIndexOf(FindText, StringComparison.CurrentCultureIgnoreCase);
            if (index < 0) return false;
            Focus();
            Select(index, FindText.Length);
            ScrollToLine(GetLineIndexFromCharacterIndex(index));
            return true;
        }

        /// <summary>Replaces the selected FindText, else finds the next one.</summary>
        public void Replace()
        {
            if (string.IsNullOrEmpty(FindText)) return;
            if (string.Equals(SelectedText, FindText, StringComparison.CurrentCultureIgnoreCase))
                SelectedText = ReplaceText ?? "";
            Find(true);
        }

        public void ReplaceAll()
        {
            if (string.IsNullOrEmpty(FindText) || string.IsNullOrEmpty(Text)) return;
            var result = new System.Text.StringBuilder();
            int start = 0, index;
            while ((index = Text.IndexOf(FindText, start, StringComparison.CurrentCultureIgnoreCase)) >= 0)
            {
                result.Append(Text, start, index - start).Append(ReplaceText ?? "");
                start = index + FindText.Length;
            }
            Text = result.Append(Text.Substring(start)).ToString();
        }
    }

    /// <summary>A thumbnail or tick of a strip: its place on the strip and its media time.</summary>
    public class ElementIndex
    {
        public int Index { get; set; }
        public long Time { get; set; }
    }

    public class PositionChangedEventArgs : RoutedEventArgs
    {
        public PositionChangedEventArgs(RoutedEvent routedEvent, double position) : base(routedEvent)
        {
            Position = position;
        }

        public double Position { get; private set; }
    }

    /// <summary>A file of a list that can be dragged out as a file.</summary>
    interface IFileItem
    {
        string FullPath { get; }
        bool Exists { get; }
    }

    /// <summary>A colour of the picker's recent list.</summary>
    public class ColorItem
    {
        public ColorItem(Color? color, string name)
        {
            Color = color;
            Name = name;
        }

        public Color? Color { get; set; }
        public string Name { get; set; }
    }
}
