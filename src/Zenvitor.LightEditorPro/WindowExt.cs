/*
 * Extension methods for WPF windows that reach below WPF through the native handle or reflection.
 * They read the HWND, set a native owner, toggle style bits with GetWindowLong and SetWindowLong,
 * and read a private field. The methods that use the handle need the native window to exist,
 * normally once the window has been shown. The rest get or set position and size in WPF units, map
 * a control's origin into window coordinates, block Alt+F4 and fetch the bounds of the screen
 * holding the window.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Utils.WinAPI;
using log4net;
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using CoreControl = System.Windows.Controls.Control;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// 窗体扩展方法
    /// </summary>
    public static class WindowExt
    {
        /// <summary>
        /// Win32 indexes for the window style and extended style, followed by the maximize-button
        /// and click-through flags.
        /// </summary>
        private const int GWL_STYLE = -16;
        private const int GWL_EXSTYLE = -20;
        private const uint WS_MAXIMIZEBOX = 0x10000;
        private const uint WS_EX_TRANSPARENT = 0x20;

        /// <summary>
        /// 获得窗口句柄
        /// </summary>
        /// <param name="win">窗口对象</param>
        /// <returns>窗口句柄</returns>
        public static IntPtr GetHandle(this Window win)
        {
            // IntPtr.Zero until the native window has been created.
            return new WindowInteropHelper(win).Handle;
        }

        /// <summary>
        /// 获取窗口位置大小
        /// </summary>
        /// <param name="win"></param>
        /// <returns></returns>
        public static Rect GetBounds(this Window win)
        {
            // Built from Left, Top, Width and Height, not from ActualWidth and ActualHeight.
            return new Rect(win.Left, win.Top, win.Width, win.Height);
        }

        /// <summary>
        /// 设置窗口位置大小
        /// </summary>
        /// <param name="win"></param>
        /// <param name="newBounds"></param>
        public static void SetBounds(this Window win, Rect newBounds)
        {
            // Position is set before size, and each property is applied on its own.
            win.Left = newBounds.Left;
            win.Top = newBounds.Top;
            win.Width = newBounds.Width;
            win.Height = newBounds.Height;
        }

        /// <summary>
        /// 设置窗口的父窗口
        /// </summary>
        /// <param name="win"></param>
        /// <param name="ownerHandle">父窗口的句柄</param>
        public static void SetOwner(this Window win, IntPtr ownerHandle)
        {
            WindowInteropHelper windowHelper = new WindowInteropHelper(win);
            // Lets a WPF window be owned by a native window known only by its handle.
            windowHelper.Owner = ownerHandle;
        }

        /// <summary>
        /// 是否禁用最大化窗体按钮
        /// </summary>
        /// <param name="win"></param>
        /// <param name="isDisable">true-表示禁止最大化 false-表示允许最大化</param>
        public static void DisableMaxmizebox(this Window win, bool isDisable)
        {
            IntPtr handle = new WindowInteropHelper(win).Handle;
            // Read-modify-write that keeps all other bits: a style of 0x16CF0000 becomes
            // 0x16CE0000 when disabling and 0x16CF0000 again when enabling.
            uint old = Zenvitor.Utils.WinAPI.User32.GetWindowLong(handle, GWL_STYLE);
            if (isDisable)
            {
                old &= ~WS_MAXIMIZEBOX;//关闭最大化窗体按钮
            }
            else
            {
                old |= WS_MAXIMIZEBOX;//开启最大化窗体按钮
            }
            User32.SetWindowLong(handle, GWL_STYLE, old);
        }

        /// <summary>
        /// 禁用使用Alt+F4关闭窗体,禁用之后建议定义窗体关闭快捷键
        /// </summary>
        /// <param name="win"></param>
        public static void DisableAltF4(this Window win)
        {
            win.KeyDown += (o, e) =>
                {
                    // Alt+F4 arrives as Key.System with the real key in SystemKey. Marking it
                    // handled stops the default close, while Close() and the title bar button
                    // still close the window.
                    if (e.Key == System.Windows.Input.Key.System && e.SystemKey == System.Windows.Input.Key.F4)
                    {//这两行代码是禁用窗口手动关闭功能
                        e.Handled = true;
                    }
                };
        }

        /// <summary>
        /// 鼠标点击是否穿透
        /// </summary>
        /// <param name="win"></param>
        /// <param name="transparent">true-表示穿透 false-表示不穿透</param>
        public static void SetTransparent(this Window win, bool transparent)
        {
            IntPtr handle = GetHandle(win);
            uint old = User32.GetWindowLong(handle, GWL_EXSTYLE);
            if (transparent)
            {
                // With WS_EX_TRANSPARENT set, mouse clicks pass through to what lies beneath: an
                // extended style of 0x100 becomes 0x120, and clearing the flag returns it to
                // 0x100.
                User32.SetWindowLong(handle, GWL_EXSTYLE, old | WS_EX_TRANSPARENT);
            }
            else
            {
                User32.SetWindowLong(handle, GWL_EXSTYLE, old & ~WS_EX_TRANSPARENT);
            }
        }

        /// <summary>
        /// 得到控件相对于window的坐标
        /// </summary>
        /// <param name="win"></param>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        public static Rect GetControlBounds(this Window win, CoreControl ctrl)
        {
            try
            {
                // A null control, or one whose TransformToAncestor throws because it is not a
                // descendant of win, yields Rect.Empty. Otherwise the rect holds the control's
                // top-left corner in window coordinates and its actual size.
                if (ctrl != null)
                {
                    return new Rect(ctrl.TransformToAncestor(win).Transform(new Point(0, 0)), new Size(ctrl.ActualWidth, ctrl.ActualHeight));
                }
            }
            catch { }
            return Rect.Empty;
        }

        /// <summary>
        /// 判断窗口是否为模式窗口
        /// </summary>
        /// <param name="window"></param>
        /// <returns></returns>
        public static bool IsModal(this Window window)
        {
            // Reads a non-public instance field of Window by name; if the field is not found, the
            // result is false rather than an exception.
            FieldInfo fi = typeof(Window).GetField("_showingAsDialog", BindingFlags.NonPublic | BindingFlags.Instance);
            return fi != null && (bool)fi.GetValue(window);
        }

        /// <summary>
        /// 获得当前窗口所在的屏幕工作区边界
        /// </summary>
        /// <param name="window"></param>
        /// <returns></returns>
        public static System.Windows.Rect GetCurrentScreenBounds(this Window window)
        {
            // Takes the bounds ScreenHelper reports for the screen holding this window's handle,
            // passes them through CoordinateHelper.ToDeviceIndependent and copies them into a
            // System.Windows.Rect; the window must already have a handle.
            var currentScreenBounds = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenBounds(window.GetHandle(), false));
            return new System.Windows.Rect(currentScreenBounds.Left, currentScreenBounds.Top, currentScreenBounds.Width, currentScreenBounds.Height);
        }
    }
}
