/*
 * Find-and-replace window that passes typing and navigation keys on to its view model. Each text
 * change in the search box runs a search with the raw text. Return or Down runs NextCommand with
 * true, and Up runs it with false. The view model is taken from DataContext when the window loads,
 * and a left-button press drags the window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// FindAndReplaceDialog.xaml 的交互逻辑
    /// </summary>
    public partial class FindAndReplaceDialog : Window
    {
        private FindAndReplaceDialogViewModel vm;

        public FindAndReplaceDialog()
        {
            InitializeComponent();
            this.Loaded += FindReplaceDialog_Loaded;
            this.PreviewKeyDown += FindReplaceDialog_KeyDown;
        }

        private void FindReplaceDialog_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                // Handled in the preview phase, so these keys reach the window before focused
                // child controls such as the search box.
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
            vm = DataContext as FindAndReplaceDialogViewModel;
        }


        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();
        }

        /// <summary>
        /// Runs on every keystroke, so each edit of the search text starts a new search with 1 as
        /// the second argument.
        /// </summary>
        private void TipTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            var value = (sender as TextBox).Text;//不作trim处理，否则看起来光标不在右端.
            vm.Search(value, 1);
        }
    }
}
