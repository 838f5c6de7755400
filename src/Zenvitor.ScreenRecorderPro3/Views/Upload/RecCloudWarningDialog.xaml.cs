/*
 * Warning dialog that is centred on its owner and can be dragged by pressing the left mouse button
 * anywhere in it.
 */
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views.Upload
{
    public partial class RecCloudWarningDialog : Window
    {
        public RecCloudWarningDialog()
        {
            InitializeComponent();
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();
        }
    }
}
