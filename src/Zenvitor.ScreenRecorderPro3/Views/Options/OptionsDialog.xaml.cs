/*
 * Options window: when it loads it turns off maximize, selects the tab named by the static
 * FunctionButtonPositioning event, and unsubscribes when it closes. A pending static NeedSetHotkey
 * request passes "sviHotkey" to the view model's SetLocation and then clears the flag. Pressing
 * the left button drags the window.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views.Options
{
    /// <summary>
    /// OptionsDialog.xaml 的交互逻辑
    /// </summary>
    public partial class OptionsDialog : DialogOwnerWindow
    {
        public OptionsDialog()
        {
            InitializeComponent();

            Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableMaxmizebox(true);
            // SetLocation names a settings page (e.g. "sviHotkey"), which is then shown.
            OptionsDialogViewModel.FunctionButtonPositioning -= OnFunctionButtonPositioning;
            OptionsDialogViewModel.FunctionButtonPositioning += OnFunctionButtonPositioning;
            this.Closed += (s, a) => OptionsDialogViewModel.FunctionButtonPositioning -= OnFunctionButtonPositioning;

            if (OptionsDialogViewModel.NeedSetHotkey)
            {
                if (DataContext is OptionsDialogViewModel vm)
                {
                    vm.SetLocation("sviHotkey");
                }

                // The flag is cleared even when DataContext is not the view model, so each request
                // is handled once.
                OptionsDialogViewModel.NeedSetHotkey = false;
            }
        }

        private void OnFunctionButtonPositioning(string key)
        {
            // FindName looks in the XAML name scope, so an unknown key or a non-tab element does
            // nothing.
            if (this.FindName(key) is System.Windows.Controls.TabItem page)
            {
                page.IsSelected = true;
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            // DragMove throws unless the left button is pressed, so the button state is checked
            // first.
            if (e.LeftButton == MouseButtonState.Pressed) DragMove();
        }

    }
}
