/*
 * A window that is kept above other windows from construction on and moves when the user presses
 * the left button anywhere on it and drags; it has no other logic of its own.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// NotVipFunctionLimitDialog.xaml 的交互逻辑
    /// </summary>
    public partial class NotVipFunctionLimitDialog : Window
    {
        public NotVipFunctionLimitDialog()
        {
            InitializeComponent();
            this.Topmost = true;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            this.DragMove();
        }
    }
}
