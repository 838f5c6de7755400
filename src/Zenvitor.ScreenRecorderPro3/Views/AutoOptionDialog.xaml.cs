using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// The countdown before the action chosen for the end of a recording (exit, sleep, shut down).
    /// </summary>
    public partial class AutoOptionDialog : Window
    {
        public AutoOptionDialog()
        {
            InitializeComponent();
        }
    }
}
