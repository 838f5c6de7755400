using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for Window1.xaml
    /// </summary>
    public partial class Window1 : Window
    {
        public Window1()
        {
            // Window with no behaviour of its own beyond the XAML.
            InitializeComponent();
        }
    }
}
