using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace Zenvitor.UI.Prompts
{
    /// <summary>
    /// 窗体扩展方法
    /// </summary>
    internal static class WindowExt
    {
        private const int GWL_STYLE = -16;
        private const uint WS_MAXIMIZEBOX = 0x10000;

        [DllImport("user32.dll")]
        private static extern uint GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        private static extern uint SetWindowLong(IntPtr hWnd, int nIndex, uint dwNewLong);

        [DllImport("user32.dll", EntryPoint = "EnableWindow")]
        private static extern bool EnableWindowNative(IntPtr hWnd, bool bEnable);

        /// <summary>
        /// 设置窗口的父窗口（Win32 或 WinForms 窗口句柄）
        /// </summary>
        public static void SetOwner(this Window win, IntPtr ownerHandle)
        {
            new WindowInteropHelper(win).Owner = ownerHandle;
        }

        /// <summary>
        /// 是否禁用最大化窗体按钮
        /// </summary>
        public static void DisableMaxmizebox(this Window win, bool isDisable)
        {
            IntPtr handle = new WindowInteropHelper(win).Handle;
            uint old = GetWindowLong(handle, GWL_STYLE);
            SetWindowLong(handle, GWL_STYLE, isDisable ? old & ~WS_MAXIMIZEBOX : old | WS_MAXIMIZEBOX);
        }

        /// <summary>
        /// 禁用使用Alt+F4关闭窗体
        /// </summary>
        public static void DisableAltF4(this Window win)
        {
            win.KeyDown += (o, e) =>
            {
                if (e.Key == Key.System && e.SystemKey == Key.F4)
                {
                    e.Handled = true;
                }
            };
        }

        /// <summary>
        /// 启用或禁用窗口的输入；IntPtr.Zero（没有拥有者）时不做任何事
        /// </summary>
        public static void EnableWindow(IntPtr handle, bool enable)
        {
            if (handle != IntPtr.Zero)
            {
                EnableWindowNative(handle, enable);
            }
        }
    }
}
