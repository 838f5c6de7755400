using System.Windows;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.ViewModels;
using GalaSoft.MvvmLight.Command;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// CommonFindAndReplaceWindow.xaml 的交互逻辑
    /// </summary>
    public partial class CommonFindAndReplaceWindow : Window
    {
        /// <summary>
        /// CommonFindAndReplaceWindow 类的新实例
        /// </summary>
        public CommonFindAndReplaceWindow()
        {
            // The Close command is bound before InitializeComponent, so XAML buttons that use it
            // find a handler at once.
            CommandBindings.Add(new CommandBinding(SystemCommands.CloseWindowCommand, (_, __) => SystemCommands.CloseWindow(this)));
            InitializeComponent();

            //命令初始化.
            PreviousCommand = new RelayCommand(() => TextBox.Find(false));
            // Find(true) searches forward and Find(false) backward; each command calls TextBox
            // only when it runs, so a TextBox set later is still used.
            FindCommand = new RelayCommand(() => TextBox.Find(true));
            ReplaceCommand = new RelayCommand(() => TextBox.Replace());
            ReplaceAllCommand = new RelayCommand(() => TextBox.ReplaceAll());
        }

        /// <summary>
        /// Set only by ShowCommonFindAndReplaceWindow; a window built any other way leaves it null
        /// and has no binding source, so its buttons do nothing.
        /// </summary>
        public FindReplaceTextBox TextBox { get; private set; }

        public RelayCommand FindCommand { get; set; }

        public RelayCommand PreviousCommand { get; set; }

        public RelayCommand ReplaceCommand { get; set; }

        public RelayCommand ReplaceAllCommand { get; set; }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        public static void ShowCommonFindAndReplaceWindow(FindReplaceTextBox findReplaceTextBox)
        {
            var dialog = new CommonFindAndReplaceWindow();
            // Owned by the main window, so it stays on top of it and closes with it.
            dialog.Owner = Application.Current.MainWindow;
            dialog.TextBox = findReplaceTextBox;
            // The window is its own binding source, set once its commands and TextBox are there
            // (they raise no change), so the XAML binds directly to them.
            dialog.DataContext = dialog;
            // The modal ShowDialog is run through Dialog.Invoke together with the value 20, and
            // the window is only set up in the lines before it.
            Dialog.Invoke(() =>
            {
                dialog.ShowDialog();
            }, 20);
        }

        private void Window_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove throws if the left button is not down when the call is made.
            DragMove();
        }
    }
}
