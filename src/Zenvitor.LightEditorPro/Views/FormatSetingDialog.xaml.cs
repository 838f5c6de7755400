/*
 * Format settings window that, once loaded, scrolls its format list so the view model's current
 * format setting is visible. LocatFormatList is public, so other code can bring any setting into
 * view. A left-button press drags the window.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// FormatSetingDialog.xaml 的交互逻辑
    /// </summary>
    public partial class FormatSetingDialog : Window
    {
        public FormatSetingDialog()
        {
            InitializeComponent();
            Loaded += FormatSetingDialog_Loaded;
        }

        private void FormatSetingDialog_Loaded(object sender, RoutedEventArgs e)
        {
            var dataContext = DataContext as FormatSetingDialogViewModel;
            // Nothing scrolls if DataContext is not this view model or no current setting is
            // chosen.
            if (dataContext != null && dataContext.CurrentFormatSetting != null)
            {
                LocatFormatList(dataContext.CurrentFormatSetting);
            }
        }

        public void LocatFormatList(FormatResolutionSetting formatResolutionSetting)
        {
            // ScrollIntoView finds the item by the object itself, so the setting passed must be an
            // item of the list box.
            formatListbox.ScrollIntoView(formatResolutionSetting);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }

        private void RadioButtonEx_Click(object sender, RoutedEventArgs e)
        {
        }
    }
}
