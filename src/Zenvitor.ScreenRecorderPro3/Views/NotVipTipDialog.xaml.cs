/*
 * Code-behind for a dialog that uses the default media font and moves when dragged with the left
 * button. On load it hides the login button when the view model's ShowLogin is false. Its get-VIP
 * button closes the dialog first and then calls Account.DisplayPay with MainWindow as the purchase
 * source.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// NotVipTipDialog.xaml 的交互逻辑
    /// </summary>
    public partial class NotVipTipDialog : Window
    {
        public NotVipTipDialog()
        {
            InitializeComponent();
            this.FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as NotVipTipDialogViewModel;
            if (vm != null)
            {
                // A missing or different view model leaves both buttons as the XAML sets them.
                if (!vm.ShowLogin)
                {
                    // Once login is collapsed, only the try button is left, so it is centred.
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnTry.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                }
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.ButtonState == System.Windows.Input.MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        private void btnGetVip_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
            Account.DisplayPay(PurchaseSource.MainWindow);
        }
    }

}
