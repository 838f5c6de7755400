using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// The windows that can be locked for a window recording (ApplicationWindowHelper).
    /// </summary>
    public partial class ApplicationWindow : Window
    {
        public ApplicationWindow()
        {
            InitializeComponent();
        }
    }
}
