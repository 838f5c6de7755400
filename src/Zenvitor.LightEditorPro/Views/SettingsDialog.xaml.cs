using System.Windows;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// The settings of the editor (language, export folder, export type); OK saves them.
    /// </summary>
    public partial class SettingsDialog : Window
    {
        public SettingsDialog()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as SettingsDialogViewModel)?.Load();
        }
    }
}
