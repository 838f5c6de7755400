/*
 * User control whose constructor only calls InitializeComponent to load its markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// ToolComponentView.xaml 的交互逻辑
    /// </summary>
    public partial class ToolComponentView : UserControl
    {
        public ToolComponentView()
        {
            InitializeComponent();
        }
    }
}
