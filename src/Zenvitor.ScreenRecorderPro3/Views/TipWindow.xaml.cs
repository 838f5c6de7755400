/*
 * Small tip window; SetTipText copies the given string into the tbTip text block, replacing any
 * earlier text.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// TipWindow.xaml 的交互逻辑
    /// </summary>
    public partial class TipWindow : Window
    {
        public TipWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 设置提示文本
        /// </summary>
        public void SetTipText(string tip)
        {
            tbTip.Text = tip;
        }
    }
}
