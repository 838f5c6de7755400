using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using Zenvitor.LightEditorPro.Windows;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Windows
{
    /// <summary>
    /// Base of the file-list and playback windows: a MaxableWindow bound to the program's own
    /// MaxableWindowViewModel that can also cover its whole screen (IsFullscreen).
    /// </summary>
    public class VideoPlayBaseWindow : MaxableWindow
    {
        private bool isFullscreen;
        private Rect boundsBeforeFullscreen;
        private WindowStyle styleBeforeFullscreen;

        public VideoPlayBaseWindow()
        {
            Icon = new BitmapImage(new Uri("pack://application:,,,/Icons/priveVelLight.ico"));
            Loaded += (sender, e) =>
            {
                if (DataContext is MaxableWindowViewModel vm)
                    vm.BoundedWindow = this;
            };
            Closed += (sender, e) =>
            {
                if (DataContext is MaxableWindowViewModel vm && vm.BoundedWindow == this)
                    vm.BoundedWindow = null;
            };
        }

        /// <summary>
        /// Covers the screen the window is on, taskbar included; false restores the bounds and
        /// style it had before.
        /// </summary>
        public bool IsFullscreen
        {
            get { return isFullscreen; }
            set
            {
                if (isFullscreen == value)
                    return;
                isFullscreen = value;
                if (value)
                {
                    boundsBeforeFullscreen = new Rect(Left, Top, Width, Height);
                    styleBeforeFullscreen = WindowStyle;
                    var bounds = new WindowInteropHelper(this).Handle.GetHandleInsideScreenBounds(false).ToDeviceIndependentRect();
                    WindowStyle = WindowStyle.None;
                    Left = bounds.Left;
                    Top = bounds.Top;
                    Width = bounds.Width;
                    Height = bounds.Height;
                    if (GridRoot != null)
                        GridRoot.Margin = new Thickness(0);
                }
                else
                {
                    WindowStyle = styleBeforeFullscreen;
                    Left = boundsBeforeFullscreen.Left;
                    Top = boundsBeforeFullscreen.Top;
                    Width = boundsBeforeFullscreen.Width;
                    Height = boundsBeforeFullscreen.Height;
                    if (GridRoot != null)
                        GridRoot.Margin = new Thickness(10);
                }
            }
        }
    }
}
