/*
 * Shows the two integers given to its constructor, converted with ToString in the current culture,
 * in two text fields of its XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// TranslateGuideTip.xaml 的交互逻辑
    /// </summary>
    public partial class TranslateGuideTip : UserControl
    {
        public TranslateGuideTip(int price1, int price2)
        {
            InitializeComponent();
            txtPrice1.Text = price1.ToString();
            txtPrice2.Text = price2.ToString();
        }
    }
}
