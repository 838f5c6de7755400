/*
 * Dialog window that loads its XAML layout and that the user can move by dragging it with the left
 * mouse button.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// RightLimitDialog.xaml 的交互逻辑
    /// </summary>
    public partial class RightLimitDialog : Window
    {
        public RightLimitDialog()
        {
            InitializeComponent();
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws unless the left button is pressed, so the state is checked first.
            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();
        }
    }
}
