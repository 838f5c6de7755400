/*
 * Code-behind for an FTP upload dialog that moves when the user presses the left button anywhere
 * on it and drags; it keeps a PasswordBox and the view model's Password in step both ways, filling
 * the box once on Loaded and writing back on every change.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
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

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableMaxmizebox(true);
            // A PasswordBox does not bind, so the saved password is put in and read back here.
            var vm = this.DataContext as ViewModels.FTPUploadDialogViewModel;
            if (vm != null)
            {
                // Setting Password here also raises txtPassword_PasswordChanged, which writes the
                // same value straight back to the view model.
                txtPassword.Password = vm.Password;
            }
        }

        private void txtPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ViewModels.FTPUploadDialogViewModel;
            // Without a view model of this type, whatever is typed stays only in the box.
            if (vm != null)
            {
                vm.Password = txtPassword.Password;
            }
        }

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
