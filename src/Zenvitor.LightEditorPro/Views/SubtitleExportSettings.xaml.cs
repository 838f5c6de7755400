/*
 * Export-settings window whose two option labels are filled in once the window has loaded, each
 * with localized text plus a fixed format suffix.
 */
using Zenvitor.LightEditorPro.Localization;
using System.Windows;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// SubtitleExportSettings.xaml 的交互逻辑
    /// </summary>
    public partial class SubtitleExportSettings : Window
    {
        public SubtitleExportSettings()
        {
            InitializeComponent();
            this.Loaded += SubtitleExportSettings_Loaded;
        }

        /// <summary>
        /// Runs on Loaded, after InitializeComponent has created RadioVideo and RadioSrt, so both
        /// controls exist here.
        /// </summary>
        void SubtitleExportSettings_Loaded(object sender, RoutedEventArgs e)
        {
            // Each label is a localized word followed by its format in parentheses.
            RadioVideo.Text = $"{Localization.Localization.Get("video")}(MP4)";
            RadioSrt.Text = $"{Localization.Localization.Get("OnlySubtitle")}(SRT)";
        }
    }
}
