using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// An error message of the recorder (ErrorMessageDialogHelper).
    /// </summary>
    public partial class ErrorMessageHintDialog : Window
    {
        public ErrorMessageHintDialog()
        {
            InitializeComponent();
        }
    }
}
