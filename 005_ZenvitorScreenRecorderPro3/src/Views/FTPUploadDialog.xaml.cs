using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// FTPUploadDialog.xaml 的交互逻辑
    /// </summary>
    public partial class FTPUploadDialog : DialogOwnerWindow
    {
        public FTPUploadDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// Maximizing is disabled once the window has loaded, not in the constructor.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableMaxmizebox(true);
        }

        /// <summary>
        /// DragMove needs the left button held down, so it is only called while the button is
        /// pressed.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }
    }
}
