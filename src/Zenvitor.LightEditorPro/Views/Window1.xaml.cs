/*
 * Window whose code-behind only loads its XAML; its TextBox_TextChanged handler has an empty body.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// Window1.xaml 的交互逻辑
    /// </summary>
    public partial class Window1 : Window
    {
        public Window1()
        {
            InitializeComponent();
        }

        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {

        }
    }
}
