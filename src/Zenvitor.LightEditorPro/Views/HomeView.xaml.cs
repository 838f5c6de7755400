/*
 * Code-behind for the home view. It only loads its XAML layout and has no handlers or state.
 */
using Zenvitor.LightEditorPro.Controls;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// HomeView.xaml 的交互逻辑
    /// </summary>
    public partial class HomeView : UserControl
    {
        public HomeView()
        {
            InitializeComponent();
        }
    }
}
