using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views.Upload
{
    /// <summary>
    /// Uploads a recording to the cloud site with its title, category, description and password (ShowMoreUploadDialogHelper).
    /// </summary>
    public partial class ShowMoreUploadDialogNew : Window
    {
        public ShowMoreUploadDialogNew()
        {
            InitializeComponent();
        }
    }
}
