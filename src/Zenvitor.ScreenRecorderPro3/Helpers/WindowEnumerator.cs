using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>A top-level window: its handle, title, class, bounds and whether its process is 32-bit.</summary>
    public class WindowInfo
    {
        public IntPtr Hwnd { get; set; }
        public string Title { get; set; } = "";
        public string ClassName { get; set; } = "";
        public Rectangle Rect { get; set; }
        public int ProcessId { get; set; }
        public bool IsWow64 { get; set; }
        public bool IsVisible { get; set; }
        public bool IsMinimized { get; set; }
    }

    /// <summary>
    /// The top-level windows of the desktop. Their properties are cached in
    /// UIRecOptions.DisPlayWindowInfo and filled only for new handles (GetWindowProperties).
    /// </summary>
    static class WindowEnumerator
    {
        private delegate bool EnumWindowsProc(IntPtr hwnd, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern bool EnumWindows(EnumWindowsProc callback, IntPtr lParam);
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern int GetWindowText(IntPtr hwnd, StringBuilder text, int count);
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern int GetClassName(IntPtr hwnd, StringBuilder name, int count);
        [DllImport("user32.dll")]
        private static extern bool IsWindowVisible(IntPtr hwnd);
        [DllImport("user32.dll")]
        private static extern bool IsIconic(IntPtr hwnd);
        [DllImport("user32.dll")]
        private static extern uint GetWindowThreadProcessId(IntPtr hwnd, out int processId);
        [DllImport("kernel32.dll")]
        private static extern bool IsWow64Process(IntPtr process, out bool wow64);

        private static readonly int ownProcessId = Process.GetCurrentProcess().Id;

        /// <summary>A visible, titled window of another program.</summary>
        public static readonly Predicate<WindowInfo> DefaultPredicate = w => w.IsVisible && !string.IsNullOrEmpty(w.Title) && w.ProcessId != ownProcessId;

        /// <summary>A window that can be locked for recording: shown and not empty.</summary>
        public static readonly Predicate<WindowInfo> LockWindowPredicate = w => !w.IsMinimized && w.Rect.Width > 0 && w.Rect.Height > 0;

        /// <summary>This program's process id.</summary>
        public static int GetProcess()
        {
            return ownProcessId;
        }

        /// <summary>The top-level windows that match predicate (all when null), with or without their properties.</summary>
        public static List<WindowInfo> FindAll(Predicate<WindowInfo> predicate = null, bool withProperties = false)
        {
            var list = new List<WindowInfo>();
            EnumWindows((hwnd, lParam) =>
            {
                var info = withProperties ? GetWindowInfo(hwnd) : new WindowInfo { Hwnd = hwnd };
                if (predicate == null || predicate(info))
                    list.Add(info);
                return true;
            }, IntPtr.Zero);
            return list;
        }

        /// <summary>Adds the properties of the given new windows to the cache.</summary>
        public static void GetWindowProperties(List<IntPtr> handles)
        {
            foreach (var hwnd in handles)
                UIRecOptions.Instance.DisPlayWindowInfo.Add(GetWindowInfo(hwnd));
        }

        /// <summary>The cached windows that a user would choose from.</summary>
        public static List<WindowInfo> GetAllWindow()
        {
            return UpdateWindowRect(UIRecOptions.Instance.DisPlayWindowInfo.FindAll(DefaultPredicate));
        }

        /// <summary>Reads the current bounds and state of the windows again.</summary>
        public static List<WindowInfo> UpdateWindowRect(List<WindowInfo> windows)
        {
            foreach (var w in windows)
            {
                var rect = new Zenvitor.Utils.WinAPI.RECT();
                Zenvitor.Utils.WinAPI.User32.GetWindowRect(w.Hwnd, ref rect);
                w.Rect = rect.ToRectangle();
                w.IsVisible = IsWindowVisible(w.Hwnd);
                w.IsMinimized = IsIconic(w.Hwnd);
            }
            return windows;
        }

        private static WindowInfo GetWindowInfo(IntPtr hwnd)
        {
            var title = new StringBuilder(256);
            GetWindowText(hwnd, title, title.Capacity);
            var className = new StringBuilder(256);
            GetClassName(hwnd, className, className.Capacity);
            GetWindowThreadProcessId(hwnd, out int processId);
            var info = new WindowInfo { Hwnd = hwnd, Title = title.ToString(), ClassName = className.ToString(), ProcessId = processId };
            try
            {
                using (var process = Process.GetProcessById(processId))
                    info.IsWow64 = Environment.Is64BitOperatingSystem && IsWow64Process(process.Handle, out bool wow64) && wow64;
            }
            catch (Exception)
            {
            }
            UpdateWindowRect(new List<WindowInfo> { info });
            return info;
        }
    }
}
