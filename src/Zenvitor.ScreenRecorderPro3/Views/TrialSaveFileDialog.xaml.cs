/*
 * Code-behind for a save-file dialog that turns off the main window's WindowTopmost while open. It
 * hooks UIRecOptions.Instance.SaveFileAction so that action closes the dialog and raises the
 * StopRecAction event. Closing clears UIRecOptions.TrialSaveFileDialogShow and sets WindowTopmost
 * back to true.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// TrialSaveFileDialog.xaml 的交互逻辑
    /// </summary>
    public partial class TrialSaveFileDialog : Window
    {
        TrialSaveFileDialogViewModel vm;
        public TrialSaveFileDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            UIRecOptions.Instance.SaveFileAction += SaveFile;
            ViewModelLocator.Instance.Main.WindowTopmost = false;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as TrialSaveFileDialogViewModel;
        }

        void SaveFile()
        {
            // Close runs OnClosing at once, so the flag and topmost state are reset before
            // StopRecAction is raised.
            Close();
            UIRecOptions.Instance.RaiseEvent("StopRecAction");
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
            UIRecOptions.TrialSaveFileDialogShow = false;
            ViewModelLocator.Instance.Main.WindowTopmost = true;
        }
    }
}
