/*
 * Code-behind for the export settings window; it only loads its XAML content.
 */
using System.Windows;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// ExportSettings.xaml 的交互逻辑
    /// </summary>
    public partial class ExportSettings : Window
    {
        public ExportSettings()
        {
            InitializeComponent();
        }
    }
}
