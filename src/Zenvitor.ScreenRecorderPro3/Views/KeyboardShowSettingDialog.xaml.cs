/*
 * Dialog window whose code-behind only loads its XAML and lets the user drag the window with the
 * left mouse button.
 */
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// KeyboardShowSettingDialog.xaml 的交互逻辑
    /// </summary>
    public partial class KeyboardShowSettingDialog : DialogOwnerWindow
    {
        public KeyboardShowSettingDialog()
        {
            InitializeComponent();
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            // OnMouseDown fires for any button, so the check limits dragging to left-button
            // presses, which DragMove requires.
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }
    }
}
