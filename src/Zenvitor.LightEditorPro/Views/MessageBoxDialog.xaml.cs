/*
 * Message box window with the default media font. On load it takes its title from the
 * MessageBoxDialogViewModel caption and disables maximizing, and it can be dragged with the left
 * mouse button.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.ViewModels;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// MessageBoxDialog.xaml 的交互逻辑
    /// </summary>
    public partial class MessageBoxDialog : Window
    {
        public MessageBoxDialog()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableMaxmizebox(true);
            var vm = DataContext as MessageBoxDialogViewModel;
            // A missing view model or caption leaves the title empty.
            Title = vm?.CaptionText ?? "";
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws unless the left button is down, so it is only called while the
            // button is pressed.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }
    }
}
