using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views.Trial
{
    /// <summary>
    /// Reminds a VIP member, once a week, of the cloud space that comes with the membership (VipRecCloudDialogHelper).
    /// </summary>
    public partial class VipRecCloudDialog : Window
    {
        public VipRecCloudDialog()
        {
            InitializeComponent();
        }
    }
}
