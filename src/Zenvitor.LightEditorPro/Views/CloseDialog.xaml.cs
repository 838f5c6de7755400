/*
 * Code-behind for the close dialog window; it only loads its XAML content.
 */
using System.Windows;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// CloseDialog.xaml 的交互逻辑
    /// </summary>
    public partial class CloseDialog : Window
    {
        public CloseDialog()
        {
            InitializeComponent();
        }
    }
}
