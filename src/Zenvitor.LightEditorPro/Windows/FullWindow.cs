/*
 * Adds a fullscreen mode on top of MaxableWindow. Setting IsFullscreen to a new value first saves
 * the normal-state bounds when entering fullscreen, and then resizes the window. When entering,
 * the window fills the whole screen that holds its handle; when leaving, it returns to the saved
 * bounds, or to that screen's working area if it is maximized. The same change sets GridRoot's
 * margin, the view model's ResizeBorder and the visibility of the top and bottom borders. Escape
 * leaves fullscreen or maximized state through view model commands.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Windows
{
    /// <summary>
    /// 支持全屏的窗口类。
    /// </summary>
    public class FullWindow : MaxableWindow
    {
        /// <summary>
        /// 是否全屏
        /// </summary>
        public bool IsFullscreen
        {
            get { return isFullscreen; }
            set
            {
                // Assigning the current value does nothing, so no bounds are saved or applied
                // again.
                if (isFullscreen != value)
                {
                    // Bounds are saved only on the way into fullscreen; on the way out,
                    // OnIsFullscreenChanged reuses them.
                    if (!isFullscreen)
                    {
                        OnIsFullscreenChanging(isFullscreen);
                    }

                    isFullscreen = value;
                    OnIsFullscreenChanged();
                }
            }
        }




        /// <summary>
        /// 初始化 Zenvitor.LightEditorPro.Windows.FullWindow 类的新实例
        /// </summary>
        public FullWindow() : base()
        {
        }

        /// <summary>
        /// 最大化之前记录下原来的位置以便还原
        /// </summary>
        /// <param name="isMaxScreen"></param>
        private void OnIsFullscreenChanging(bool isMaxScreen)
        {
            // The argument is the old flag, which is false when entering. Only a window in normal
            // state records its bounds, and leaving fullscreen in normal state later reuses
            // whatever rectangle was stored last.
            if (!isMaxScreen && WindowState == WindowState.Normal)
            {
                RestoreBoundsNew = this.GetBounds();
            }
        }

        /// <summary>
        /// 最大化之后左上角到底位置
        /// </summary>
        private void OnIsFullscreenChanged()
        {
            if (IsFullscreen)
            {
                ResizeMode = ResizeMode.NoResize;
                // The handle's screen bounds are converted to device-independent units before
                // SetBounds, and the whole screen area is used rather than the working area.
                var screenBounds = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenBounds(this.GetHandle()));
                this.SetBounds(new Rect(screenBounds.Left, screenBounds.Top, screenBounds.Width, screenBounds.Height));
            }
            else
            {
                ResizeMode = ResizeMode.CanResize;
                var oldBound = RestoreBoundsNew;
                if (WindowState == WindowState.Normal)
                {
                    // An empty rectangle means nothing was saved, so the window keeps its current
                    // size and position.
                    if (!oldBound.IsEmpty)
                    {
                        this.SetBounds(oldBound);
                    }
                }
                else if (WindowState == WindowState.Maximized)
                {
                    // While maximized, the window fills the working area of its current screen
                    // instead of the saved bounds.
                    var screenBounds = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenWorkingArea(this.GetHandle()));
                    this.SetBounds(new Rect(screenBounds.Left, screenBounds.Top, screenBounds.Width, screenBounds.Height));
                }
            }

            var gridRoot = GridRoot;
            var mWVM = MWVM;
            // Fullscreen sets margin 0 and ResizeBorder 0, maximized sets 0 and 10, and otherwise
            // 10 and 14; this step is skipped while GridRoot or MWVM is null.
            if (gridRoot != null && mWVM != null)
            {
                if (IsFullscreen)
                {
                    gridRoot.Margin = new Thickness(0);
                    mWVM.ResizeBorder = 0;
                }
                else if (mWVM.IsMaximized)
                {
                    gridRoot.Margin = new Thickness(0);
                    mWVM.ResizeBorder = 10;
                }
                else
                {
                    gridRoot.Margin = new Thickness(10);
                    mWVM.ResizeBorder = 14;
                }
            }

            var topBorder = TopBorder;
            if (topBorder != null)
            {
                // Top and bottom borders are hidden only in fullscreen and shown again when it
                // ends.
                topBorder.Visibility = IsFullscreen ? Visibility.Collapsed : Visibility.Visible;
            }
            var bottomBorder = BottomBorder;
            if (bottomBorder != null)
            {
                bottomBorder.Visibility = IsFullscreen ? Visibility.Collapsed : Visibility.Visible;
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);;
            // Each check reads the view model after the previous command has run, so one Escape
            // can leave fullscreen and then also restore a maximized window.
            if (e.Key == Key.Escape)
            {
                var mwvm = MWVM as FullWindowViewModel;
                if ((mwvm?.IsFullscreen).Value)
                {
                    mwvm?.UnFullscreenCommand.Execute(null);
                }
                if ((mwvm?.IsMaximized).Value)
                {
                    mwvm?.RestoreCommand.Execute(null);
                }
            }
        }

         private double dragTop = 0;
        private bool isPressed = false;
        private bool isFullscreen = false;

        /// <summary>
        /// 当鼠标左键按下时触发。
        /// </summary>
        /// <param name="e">传递影响此事件的所有状态变量的事件数据。</param>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // Outside fullscreen, a press stores Top in dragTop and moves the window; in
            // fullscreen the press is ignored, and the base handler is never called.
            if (e.LeftButton == MouseButtonState.Pressed && !IsFullscreen)
            {
                dragTop = Top;
                this.DragMove();
                isPressed = true;
                return;
            }
        }
    }
}
