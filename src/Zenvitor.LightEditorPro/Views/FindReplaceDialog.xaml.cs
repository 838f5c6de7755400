/*
 * Find-and-replace window that sends the search box text to its view model on every change. Return
 * and Down run NextCommand with true, and Up runs it with false. The view model comes from
 * DataContext once the window has loaded, and the left button drags the window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// FindReplaceDialog.xaml 的交互逻辑
    /// </summary>
    public partial class FindReplaceDialog : Window
    {
        private FindReplaceDialogViewModel vm;

        public FindReplaceDialog()
        {
            InitializeComponent();
            this.Loaded += FindReplaceDialog_Loaded;
            this.PreviewKeyDown += FindReplaceDialog_KeyDown;
        }

        private void FindReplaceDialog_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                // Caught in the preview phase, ahead of focused child controls, so pressing Return
                // in the search box moves through the matches.
                case Key.Return:
                case Key.Down:
                    vm.NextCommand?.Execute(true);
                    break;
                case Key.Up:
                    vm.NextCommand?.Execute(false);
                    break;
            }
        }

        private void FindReplaceDialog_Loaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as FindReplaceDialogViewModel;
        }


        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();
        }

        private void TipTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The text is passed untrimmed, exactly as typed.
            var value = (sender as TextBox).Text;
            vm.Search(value, 1);
        }
    }
}
