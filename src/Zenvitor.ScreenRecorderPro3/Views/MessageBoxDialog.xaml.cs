using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// The message box of the program (MessageBoxDialogHelper): text, an optional check box, and the buttons of its MessageBoxButton.
    /// </summary>
    public partial class MessageBoxDialog : Window
    {
        public MessageBoxDialog()
        {
            InitializeComponent();
        }
    }
}
