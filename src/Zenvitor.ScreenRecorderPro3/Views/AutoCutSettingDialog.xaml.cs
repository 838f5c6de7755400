using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Splits a recording into parts by time or by size (AutoCutDialogHelper).
    /// </summary>
    public partial class AutoCutSettingDialog : Window
    {
        public AutoCutSettingDialog()
        {
            InitializeComponent();
        }
    }
}
