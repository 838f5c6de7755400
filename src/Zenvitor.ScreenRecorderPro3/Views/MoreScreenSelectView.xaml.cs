/*
 * Code-behind for the multi-screen picker view; it only loads the XAML layout.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class MoreScreenSelectView : UserControl
    {
        public MoreScreenSelectView()
        {
            this.InitializeComponent();
        }
    }
}
