using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Stops a recording after a time or a size, then runs the chosen action (AutoStopDialogHelper).
    /// </summary>
    public partial class AutoStopSettingDialog : Window
    {
        public AutoStopSettingDialog()
        {
            InitializeComponent();
        }
    }
}
