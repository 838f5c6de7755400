/*
 * Code-behind for a video upload dialog whose tag and description boxes show localized hint texts
 * until the user types. For each box a flag records real input: while it is unset, focus clears
 * the hint and losing focus puts it back. The first text that is neither empty nor the hint sets
 * the flag for good, and upload reads the flags to choose what to send. The window also moves when
 * dragged with the left button and calls DisableMaxmizebox on load.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// YouTubeUploadDialog.xaml 的交互逻辑
    /// </summary>
    public partial class YouTubeUploadDialog : DialogOwnerWindow
    {
        /// <summary>
        /// Set once the tag box holds text other than the hint and never reset, so after that,
        /// focus changes leave the box alone even if it is later emptied.
        /// </summary>
        bool tagInputed = false;

        /// <summary>
        /// Looked up in the localization on every access, so it follows the current language rather
        /// than a cached value.
        /// </summary>
        public static string DefaultTagText
        {
            get
            {
                return Localization.Localization.Get("VideoTagExample");
            }
        }

        bool descInputed = false;

        public static string DefaultDescText
        {
            get
            {
                return Localization.Localization.Get("Description");
            }
        }

        public YouTubeUploadDialog()
        {
            InitializeComponent();
            txtTag.Text = DefaultTagText;
            txtDesc.Text = DefaultDescText;
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableMaxmizebox(true);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        void txtTag_GotFocus(object sender, RoutedEventArgs e)
        {
            if (!tagInputed)
            {
                txtTag.Text = "";
            }
        }

        void txtTag_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!tagInputed)
            {
                txtTag.Text = DefaultTagText;
            }
        }

        private void txtTag_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Both the empty text left by clearing the hint and the hint restored on lost focus
            // fail this test, so only typing sets the flag; for example, typing "a" into the
            // cleared box sets it.
            if (!tagInputed && !string.IsNullOrEmpty(txtTag.Text) && txtTag.Text != DefaultTagText)
            {
                tagInputed = true;
            }
        }

        private void txtDesc_GotFocus(object sender, RoutedEventArgs e)
        {
            if (!descInputed)
            {
                txtDesc.Text = "";
            }
        }

        private void txtDesc_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!descInputed)
            {
                txtDesc.Text = DefaultDescText;
            }
        }

        private void txtDesc_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The same rule as the tag box, compared against DefaultDescText.
            if (!descInputed && !string.IsNullOrEmpty(txtDesc.Text) && txtDesc.Text != DefaultDescText)
            {
                descInputed = true;
            }
        }

        /// <summary>
        /// Upload: the description and tags typed here (not the hint texts) go to the view
        /// model's UploadCommand with the video's details.
        /// </summary>
        private void btnUpload_Click(object sender, RoutedEventArgs e)
        {
            // The null-conditional call does nothing if DataContext is not a
            // YouTubeUploadDialogViewModel.
            var meta = new Zenvitor.Net.Upload.VideoMeta
            {
                Description = descInputed ? txtDesc.Text : "",
                Tag = tagInputed ? txtTag.Text : ""
            };
            (this.DataContext as ViewModels.YouTubeUploadDialogViewModel)?.UploadCommand.Execute(meta);
        }
    }
}
