/*
 * WPF user control code-behind whose constructor only loads the layout declared in its XAML.
 */
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// PlayerBaseView.xaml 的交互逻辑
    /// </summary>
    public partial class PlayerBaseView : UserControl
    {
        public PlayerBaseView()
        {
            InitializeComponent();
        }
    }
}
