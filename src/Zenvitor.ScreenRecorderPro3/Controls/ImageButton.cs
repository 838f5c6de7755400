using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>A button drawn as its normal, hover and pressed images (Themes/Generic.xaml).</summary>
    public class ImageButton : CheckableImageButton
    {
        static ImageButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageButton), new FrameworkPropertyMetadata(typeof(ImageButton)));
        }

        /// <summary>The tooltip text of a tool with its hotkey, e.g. "Screenshot (Ctrl+Q)".</summary>
        public string GetButtonTooltipWithHotkey(string text, string hotkey)
        {
            return string.IsNullOrEmpty(hotkey) || hotkey == "None" ? text : string.Format("{0} ({1})", text, hotkey);
        }
    }

    /// <summary>An image button with its text beside the image (its Content).</summary>
    public class TextImageButton : ImageButton
    {
        static TextImageButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TextImageButton), new FrameworkPropertyMetadata(typeof(TextImageButton)));
        }
    }

    /// <summary>The sound buttons of the panels.</summary>
    public class VoiceImageButton : ImageButton
    {
    }

    /// <summary>An image button that remembers that it was clicked (IsClick).</summary>
    public class SImageButton : ImageButton
    {
        public bool IsClick { get; set; }

        protected override void OnClick()
        {
            IsClick = true;
            base.OnClick();
        }
    }

    /// <summary>
    /// The round buttons of the recording panels (screen, region, sound, camera): an image with a
    /// description under it and, when HasDropdown, an arrow (CheckElement) that opens the button's
    /// menu through ShowingDropdown.
    /// </summary>
    public class MainCircleImageButton : ImageButton
    {
        public static readonly DependencyProperty ShowingDropdownProperty = DependencyProperty.Register("ShowingDropdown", typeof(bool), typeof(MainCircleImageButton),
            new FrameworkPropertyMetadata(false, (d, e) => ((MainCircleImageButton)d).ShowingDropdownChanged?.Invoke(d, EventArgs.Empty)));
        public static readonly DependencyProperty HasDropdownProperty = DependencyProperty.Register("HasDropdown", typeof(bool), typeof(MainCircleImageButton), new FrameworkPropertyMetadata(true));
        public static readonly DependencyProperty IsFunctionalProperty = DependencyProperty.Register("IsFunctional", typeof(bool), typeof(MainCircleImageButton), new FrameworkPropertyMetadata(true));
        public static readonly DependencyProperty HasAudioBtnProperty = DependencyProperty.Register("HasAudioBtn", typeof(bool), typeof(MainCircleImageButton), new FrameworkPropertyMetadata(false));
        public static readonly DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(MainCircleImageButton), new FrameworkPropertyMetadata(""));

        static MainCircleImageButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MainCircleImageButton), new FrameworkPropertyMetadata(typeof(MainCircleImageButton)));
        }

        public event EventHandler ShowingDropdownChanged;
        /// <summary>A left press on the button's image (not on its arrow).</summary>
        public event EventHandler CheckPreviewMouseLeftButtonDown;

        public bool ShowingDropdown { get { return (bool)GetValue(ShowingDropdownProperty); } set { SetValue(ShowingDropdownProperty, value); } }
        public bool HasDropdown { get { return (bool)GetValue(HasDropdownProperty); } set { SetValue(HasDropdownProperty, value); } }
        /// <summary>False greys the button out while it stays clickable.</summary>
        public bool IsFunctional { get { return (bool)GetValue(IsFunctionalProperty); } set { SetValue(IsFunctionalProperty, value); } }
        /// <summary>Shows the sound level button beside the image.</summary>
        public bool HasAudioBtn { get { return (bool)GetValue(HasAudioBtnProperty); } set { SetValue(HasAudioBtnProperty, value); } }
        public string Description { get { return (string)GetValue(DescriptionProperty); } set { SetValue(DescriptionProperty, value); } }

        /// <summary>The arrow part of the template, where the menu opens.</summary>
        public FrameworkElement CheckElement { get; private set; }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (CheckElement != null)
                CheckElement.MouseLeftButtonUp -= OnCheckElementMouseUp;
            CheckElement = GetTemplateChild("PART_Check") as FrameworkElement;
            if (CheckElement != null)
                CheckElement.MouseLeftButtonUp += OnCheckElementMouseUp;
        }

        private void OnCheckElementMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (HasDropdown)
            {
                ShowingDropdown = !ShowingDropdown;
                e.Handled = true;
            }
        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
            if (CheckElement == null || !CheckElement.IsMouseOver)
                CheckPreviewMouseLeftButtonDown?.Invoke(this, EventArgs.Empty);
        }
    }
}
