/*
 * Shows the notice about VIP time running out and offers one action button based on the view
 * model's VIPDaysLeft. When the window loads, the button that does not apply is hidden and the
 * remaining one is centred. A left press anywhere on the window drags it, and the renew handler
 * closes the dialog before opening the payment screen.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// ExpiringVipTipDialog.xaml 的交互逻辑
    /// </summary>
    public partial class ExpiringVipTipDialog : Window
    {
        public ExpiringVipTipDialog()
        {
            InitializeComponent();
            this.FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            ExpiringVipTipDialogViewMode vm = DataContext as ExpiringVipTipDialogViewMode;
            if (vm != null)
            {
                // Only a positive count keeps "next time". For example, 3 days left shows
                // btnNextTime, while 0 or a negative count shows btnTry.
                if (vm.VIPDaysLeft > 0)
                {
                    btnTry.Visibility = Visibility.Collapsed;
                    btnNextTime.HorizontalAlignment = HorizontalAlignment.Center;
                }
                else
                {
                    btnNextTime.Visibility = Visibility.Collapsed;
                    btnTry.HorizontalAlignment = HorizontalAlignment.Center;
                }
            }
        }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            if (e.ButtonState == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }

        private void btnRewVip_Click(object sender, RoutedEventArgs e)
        {
            Close();
            // The dialog is closed first, so it is gone before the payment screen opens, with the
            // main window given as the purchase source.
            Account.DisplayPay(PurchaseSource.MainWindow);
        }
    }
}
