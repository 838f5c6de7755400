/*
 * Code-behind for the compression parameter settings window; it only loads its XAML content.
 */
using System.Windows;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// CompressParaSettingDialog.xaml 的交互逻辑
    /// </summary>
    public partial class CompressParaSettingDialog : Window
    {
        public CompressParaSettingDialog()
        {
            InitializeComponent();
        }
    }
}
