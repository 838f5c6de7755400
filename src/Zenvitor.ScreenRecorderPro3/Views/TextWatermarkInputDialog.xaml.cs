/*
 * Code-behind for a dialog that collects watermark text. On Loaded it copies WatermarkText from
 * the view model in its DataContext into the text box, and Enter submits through the view model's
 * SetWatermarkTextCommand. OK is enabled only for non-blank text, a tip shows while the box is
 * empty and unfocused, and dragging the window background moves the window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for TextWatermarkInputDialog.xaml
    /// </summary>
    public partial class TextWatermarkInputDialog : DialogOwnerWindow
    {
        private TextWatermarkInputDialogViewModel vm = null;

        public TextWatermarkInputDialog()
        {
            InitializeComponent();

            Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as TextWatermarkInputDialogViewModel;
            txtText.Text = vm?.WatermarkText;

            tbTip.Visibility = string.IsNullOrEmpty(txtText.Text) ? Visibility.Visible : Visibility.Collapsed;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // Source equals the window only when the press is not on a child element, so clicks in
            // the text box or on buttons don't start a drag.
            if (e.ButtonState == MouseButtonState.Pressed && e.Source == this)
            {
                DragMove();
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Enter submits only when OK is enabled, following the same rule as the button.
            if (e.Key == Key.Return && btnOK.IsEnabled && vm != null)
            {
                vm.SetWatermarkTextCommand.Execute(txtText.Text);
            }
        }

        /// <summary>
        /// Blank means whitespace-only, so "  " disables OK. The tip uses IsNullOrEmpty instead, so
        /// the same "  " hides the tip while OK stays disabled.
        /// </summary>
        private void txtText_TextChanged(object sender, TextChangedEventArgs e)
        {
            btnOK.IsEnabled = !string.IsNullOrWhiteSpace(txtText.Text);
        }

        private void txtText_GotFocus(object sender, RoutedEventArgs e)
        {
            tbTip.Visibility = Visibility.Collapsed;
        }

        private void txtText_LostFocus(object sender, RoutedEventArgs e)
        {
            tbTip.Visibility = string.IsNullOrEmpty(txtText.Text) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Focusing the text box also hides the tip through txtText_GotFocus.
        /// </summary>
        private void tbTip_MouseDown(object sender, MouseButtonEventArgs e)
        {
            txtText.Focus();
        }
    }
}
