/*
 * A draggable dialog window that, when its view model reports IsFloatSource, moves up 66 units on
 * load, then passes its handle to WindowHelper.IsWindowSetDisplay. Outside Windows 10 it enables
 * transparency in the constructor.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using GalaSoft.MvvmLight.Messaging;
using System.Windows.Interop;
using Zenvitor.ScreenRecorderPro3.Views.Recording;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for RecordingStopSettingDialog.xaml
    /// </summary>
    public partial class RecordingStopSettingDialog : Window
    {
        public RecordingStopSettingDialog()
        {
            InitializeComponent();

            Loaded += OnLoaded;

            if (!AppSettings.IsWin10)
            {
                // WPF allows AllowsTransparency to change only before the window is shown, so it
                // is set here rather than in OnLoaded.
                AllowsTransparency = true;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            var vm = DataContext as RecordingStopSettingDialogViewModel;
            if (vm != null && vm.IsFloatSource)
            {
                Top -= 66;
            }
            WindowHelper.IsWindowSetDisplay(this.GetHandle(), true);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // DragMove throws unless the left button is down, which the check above ensures.
                DragMove();
            }
        }
    }
}
