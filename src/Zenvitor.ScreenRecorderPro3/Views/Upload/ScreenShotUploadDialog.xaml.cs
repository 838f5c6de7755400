using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views.Upload
{
    /// <summary>
    /// The title, privacy and password of a screenshot to upload (ScreenShotUploadDialogHelper).
    /// </summary>
    public partial class ScreenShotUploadDialog : Window
    {
        public ScreenShotUploadDialog()
        {
            InitializeComponent();
        }
    }
}
