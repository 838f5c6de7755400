/*
 * Code-behind for a draggable window that, once loaded, moves itself up when its
 * SetDisplayViewModel reports a float source and passes its handle to
 * WindowHelper.IsWindowSetDisplay.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class SetDisplayWindow : Window
    {
        public SetDisplayWindow()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            // AllowsTransparency must be set before the window is shown, so it is set here, only
            // when IsWin10 is false.
            if (!AppSettings.IsWin10)
            {
                AllowsTransparency = true;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            SetDisplayViewModel dataContext = this.DataContext as SetDisplayViewModel;
            if (dataContext != null && dataContext.IsFloatSource)
            {
                Top -= 66;
            }
            WindowHelper.IsWindowSetDisplay(WindowExt.GetHandle(this), true);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove requires the left button to be held.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }
    }
}
