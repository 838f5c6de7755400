/*
 * Code-behind for a close-action dialog. It disables the maximize box on load, hides the
 * minimize-to-tray option when App.IsWPS is true, and lets a left-button press drag the window.
 */
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// CloseActionDialog.xaml 的交互逻辑
    /// </summary>
    public partial class CloseActionDialog
    {
        public CloseActionDialog()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WindowExt.DisableMaxmizebox(this, true);
            // Collapsed rather than Hidden, so the button takes no layout space.
            rbtnCloseMinToTray.Visibility = App.IsWPS ? Visibility.Collapsed : Visibility.Visible;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }
    }
}
