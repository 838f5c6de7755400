/*
 * A borderless About window whose left-button press anywhere starts a window drag.
 */
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AboutDialog.xaml 的交互逻辑
    /// </summary>
    public partial class AboutDialog : Window
    {
        public AboutDialog()
        {
            InitializeComponent();
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();
        }
    }
}
