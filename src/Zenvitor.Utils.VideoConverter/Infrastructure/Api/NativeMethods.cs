using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Api
{
    /// <summary>
    /// Win32 declarations used by the converter's windows and controls: user32, gdi32, dwmapi,
    /// shcore, shell32 and gdiplus.
    /// </summary>
    public static partial class NativeMethods
    {
        /// <summary>
        /// The libraries below exist only on Windows; elsewhere each call does nothing and
        /// returns zero, false or null.
        /// </summary>
        public static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        public delegate IntPtr WndProc(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        public static readonly HandleRef NullHandleRef = new HandleRef(null, IntPtr.Zero);
        public static readonly HandleRef TopHandleRef = new HandleRef(null, IntPtr.Zero);
        public static readonly HandleRef BottomHandleRef = new HandleRef(null, (IntPtr)1);

        public const byte AC_SRC_OVER = 0x00;
        public const byte AC_SRC_ALPHA = 0x01;
        public const int HT_TRANSPARENT = -1;

        public static int SizeframeX => SystemInformation.FrameBorderSize.Width;
        public static int SizeframeY => SystemInformation.FrameBorderSize.Height;

        /// <summary>
        /// Desktop composition is on (always on from Windows 8); false where dwmapi is missing.
        /// </summary>
        public static bool IsAeroEnabled
        {
            get
            {
                try
                {
                    return Environment.OSVersion.Version.Major >= 6 && DwmIsCompositionEnabled(out var enabled) == 0 && enabled;
                }
                catch
                {
                    return false;
                }
            }
        }

        public static class WindowMessages
        {
            public const int WM_CREATE = 0x0001;
            public const int WM_SETREDRAW = 0x000B;
            public const int WM_GETMINMAXINFO = 0x0024;
            public const int WM_WINDOWPOSCHANGED = 0x0047;
            public const int WM_DISPLAYCHANGE = 0x007E;
            public const int WM_NCCALCSIZE = 0x0083;
            public const int WM_NCHITTEST = 0x0084;
            public const int WM_NCACTIVATE = 0x0086;
            public const int WM_NCLBUTTONDOWN = 0x00A1;
            public const int WM_LBUTTONUP = 0x0202;
            public const int WM_HOTKEY = 0x0312;
            public const int WM_GETSYSMENU = 0x0313;
            public const int EM_SETCUEBANNER = 0x1501;
            public const int EM_SHOWBALLOONTIP = 0x1503;
        }

        public enum HitTests
        {
            HTNOWHERE = 0, HTCLIENT = 1, HTCAPTION = 2, HTLEFT = 10, HTRIGHT = 11, HTTOP = 12, HTTOPLEFT = 13,
            HTTOPRIGHT = 14, HTBOTTOM = 15, HTBOTTOMLEFT = 16, HTBOTTOMRIGHT = 17
        }

        public static class NcHitTests
        {
            public static readonly IntPtr HTCAPTION = (IntPtr)HitTests.HTCAPTION;
            public static readonly IntPtr HTLEFT = (IntPtr)HitTests.HTLEFT;
            public static readonly IntPtr HTRIGHT = (IntPtr)HitTests.HTRIGHT;
            public static readonly IntPtr HTTOP = (IntPtr)HitTests.HTTOP;
            public static readonly IntPtr HTTOPLEFT = (IntPtr)HitTests.HTTOPLEFT;
            public static readonly IntPtr HTTOPRIGHT = (IntPtr)HitTests.HTTOPRIGHT;
            public static readonly IntPtr HTBOTTOM = (IntPtr)HitTests.HTBOTTOM;
            public static readonly IntPtr HTBOTTOMLEFT = (IntPtr)HitTests.HTBOTTOMLEFT;
            public static readonly IntPtr HTBOTTOMRIGHT = (IntPtr)HitTests.HTBOTTOMRIGHT;
        }

        [Flags]
        public enum SetWindowPosFlags : uint
        {
            SWP_NOSIZE = 0x0001, SWP_NOMOVE = 0x0002, SWP_NOZORDER = 0x0004, SWP_NOACTIVATE = 0x0010,
            SWP_DRAWFRAME = 0x0020, SWP_SHOWWINDOW = 0x0040, SWP_HIDEWINDOW = 0x0080
        }

        [Flags]
        public enum RedrawWindows : uint
        {
            Invalidate = 0x0001, Erase = 0x0004, AllChildren = 0x0080, Frame = 0x0400
        }

        [Flags]
        public enum FileOperationFlags : ushort
        {
            FOF_SILENT = 0x0004, FOF_NOCONFIRMATION = 0x0010, FOF_ALLOWUNDO = 0x0040, FOF_NOERRORUI = 0x0400,
            FOF_WANTNUKEWARNING = 0x4000
        }

        public enum FileOperationType : uint
        {
            FO_DELETE = 0x0003
        }

        public enum ProcessDpiAwareness
        {
            Process_DPI_Unaware = 0, Process_System_DPI_Aware = 1, Process_Per_Monitor_DPI_Aware = 2
        }

        public enum MonitorDpiType
        {
            MDT_EFFECTIVE_DPI = 0
        }

        public enum DeviceCap
        {
            LOGPIXELSX = 88, LOGPIXELSY = 90
        }

        public enum DwmWindowAttributes
        {
            DWMWA_NCRENDERING_POLICY = 2
        }

        public enum DwmNcRenderingPolicy
        {
            DWMNCRP_ENABLED = 2
        }

        public enum ABMsg
        {
            ABM_NEW = 0, ABM_REMOVE = 1
        }

        public enum WindowLongs
        {
            GWL_WNDPROC = -4
        }

        public enum UpdateLayeredWindowFlags
        {
            ULW_ALPHA = 0x02
        }

        public enum OpenFolderAndSelectItems : uint
        {
            None = 0
        }

        public enum DriverStringOptions
        {
            CmapLookup = 1
        }

        [Flags]
        public enum AnimateWindows : uint
        {
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct RECT
        {
            public int Left, Top, Right, Bottom;

            public RECT(int left, int top, int right, int bottom)
            {
                Left = left;
                Top = top;
                Right = right;
                Bottom = bottom;
            }

            public int Width => Right - Left;
            public int Height => Bottom - Top;
            public Point DrawingLocation => new Point(Left, Top);
            public Size DrawingSize => new Size(Width, Height);

            public static implicit operator Rectangle(RECT rect) => Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom);
            public static implicit operator RECT(Rectangle rect) => new RECT(rect.Left, rect.Top, rect.Right, rect.Bottom);
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public static readonly POINT Empty = new POINT();
            public int X, Y;

            public POINT(int x, int y)
            {
                X = x;
                Y = y;
            }

            public static explicit operator POINT(Point point) => new POINT(point.X, point.Y);
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct POINTF
        {
            public float X, Y;

            public static explicit operator POINTF(PointF point) => new POINTF { X = point.X, Y = point.Y };
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct SIZE
        {
            public int cx, cy;

            public SIZE(int cx, int cy)
            {
                this.cx = cx;
                this.cy = cy;
            }

            public static explicit operator SIZE(Size size) => new SIZE(size.Width, size.Height);
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct MARGINS
        {
            public int Left, Right, Top, Bottom;

            public static explicit operator MARGINS(Padding padding) => new MARGINS { Left = padding.Left, Right = padding.Right, Top = padding.Top, Bottom = padding.Bottom };
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct BlendFunction
        {
            public byte BlendOp, BlendFlags, SourceConstantAlpha, AlphaFormat;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct APPBARDATA
        {
            public int cbSize;
            public IntPtr hWnd;
            public int uCallbackMessage;
            public int uEdge;
            public RECT rc;
            public IntPtr lParam;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct EditBalloonTip
        {
            public int cbStruct;
            public string pszTitle;
            public string pszText;
            public ToolTipIcon ttiIcon;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHFILEOPSTRUCT
        {
            public IntPtr hwnd;
            public FileOperationType wFunc;
            public string pFrom;
            public string pTo;
            public FileOperationFlags fFlags;
            [MarshalAs(UnmanagedType.Bool)] public bool fAnyOperationsAborted;
            public IntPtr hNameMappings;
            public string lpszProgressTitle;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct NCCALCSIZE_PARAMS
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)] public RECT[] rc;
            public IntPtr lppos;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct COMBOBOXINFO
        {
            public int cbSize;
            public RECT rcItem, rcButton;
            public int stateButton;
            public IntPtr hwndCombo, hwndEdit, hwndList;
        }

        public static COMBOBOXINFO GetComboBoxInfo(IntPtr hWnd)
        {
            var info = new COMBOBOXINFO { cbSize = Marshal.SizeOf(typeof(COMBOBOXINFO)) };
            GetComboBoxInfo(hWnd, ref info);
            return info;
        }

        [DllImport("user32.dll", EntryPoint = "GetComboBoxInfo")] private static extern bool GetComboBoxInfoNative(IntPtr hWnd, ref COMBOBOXINFO pcbi);
        private static bool GetComboBoxInfo(IntPtr hWnd, ref COMBOBOXINFO pcbi) => IsWindows ? GetComboBoxInfoNative(hWnd, ref pcbi) : default(bool);
        [DllImport("user32.dll", EntryPoint = "SendMessage")] private static extern IntPtr SendMessageNative(HandleRef hWnd, int msg, int wParam, int lParam);
        public static IntPtr SendMessage(HandleRef hWnd, int msg, int wParam, int lParam) => IsWindows ? SendMessageNative(hWnd, msg, wParam, lParam) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "SendMessage")] private static extern IntPtr SendMessageNative(HandleRef hWnd, int msg, IntPtr wParam, IntPtr lParam);
        public static IntPtr SendMessage(HandleRef hWnd, int msg, IntPtr wParam, IntPtr lParam) => IsWindows ? SendMessageNative(hWnd, msg, wParam, lParam) : default(IntPtr);
        [DllImport("user32.dll", CharSet = CharSet.Unicode, EntryPoint = "SendMessage")] private static extern IntPtr SendMessageNative(HandleRef hWnd, int msg, bool wParam, string lParam);
        public static IntPtr SendMessage(HandleRef hWnd, int msg, bool wParam, string lParam) => IsWindows ? SendMessageNative(hWnd, msg, wParam, lParam) : default(IntPtr);
        [DllImport("user32.dll", CharSet = CharSet.Unicode, EntryPoint = "SendMessage")] private static extern IntPtr SendMessageNative(HandleRef hWnd, int msg, int wParam, ref EditBalloonTip lParam);
        public static IntPtr SendMessage(HandleRef hWnd, int msg, int wParam, ref EditBalloonTip lParam) => IsWindows ? SendMessageNative(hWnd, msg, wParam, ref lParam) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "PostMessage")] private static extern bool PostMessageNative(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
        public static bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam) => IsWindows ? PostMessageNative(hWnd, msg, wParam, lParam) : default(bool);
        [DllImport("user32.dll", EntryPoint = "SetWindowPos")] private static extern bool SetWindowPosNative(HandleRef hWnd, HandleRef hWndInsertAfter, int x, int y, int cx, int cy, SetWindowPosFlags flags);
        public static bool SetWindowPos(HandleRef hWnd, HandleRef hWndInsertAfter, int x, int y, int cx, int cy, SetWindowPosFlags flags) => IsWindows ? SetWindowPosNative(hWnd, hWndInsertAfter, x, y, cx, cy, flags) : default(bool);
        [DllImport("user32.dll", EntryPoint = "SetWindowLong")] private static extern IntPtr SetWindowLongNative(HandleRef hWnd, WindowLongs index, WndProc newProc);
        public static IntPtr SetWindowLong(HandleRef hWnd, WindowLongs index, WndProc newProc) => IsWindows ? SetWindowLongNative(hWnd, index, newProc) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "CallWindowProc")] private static extern IntPtr CallWindowProcNative(IntPtr prevWndFunc, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
        public static IntPtr CallWindowProc(IntPtr prevWndFunc, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam) => IsWindows ? CallWindowProcNative(prevWndFunc, hWnd, msg, wParam, lParam) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "GetWindowRect")] private static extern bool GetWindowRectNative(IntPtr hWnd, ref RECT rect);
        public static bool GetWindowRect(IntPtr hWnd, ref RECT rect)
        {
            if (IsWindows) return GetWindowRectNative(hWnd, ref rect);
            // Elsewhere the window's screen rectangle comes from its control.
            var control = Control.FromHandle(hWnd);
            if (control == null) return false;
            rect = control.Parent == null ? control.Bounds : control.Parent.RectangleToScreen(control.Bounds);
            return true;
        }
        [DllImport("user32.dll", EntryPoint = "GetClientRect")] private static extern bool GetClientRectNative(IntPtr hWnd, ref RECT rect);
        public static bool GetClientRect(IntPtr hWnd, ref RECT rect)
        {
            if (IsWindows) return GetClientRectNative(hWnd, ref rect);
            var control = Control.FromHandle(hWnd);
            if (control == null) return false;
            rect = control.ClientRectangle;
            return true;
        }
        [DllImport("user32.dll", EntryPoint = "GetDC")] private static extern IntPtr GetDCNative(IntPtr hWnd);
        public static IntPtr GetDC(IntPtr hWnd) => IsWindows ? GetDCNative(hWnd) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "GetWindowDC")] private static extern IntPtr GetWindowDCNative(IntPtr hWnd);
        public static IntPtr GetWindowDC(IntPtr hWnd) => IsWindows ? GetWindowDCNative(hWnd) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "ReleaseDC")] private static extern int ReleaseDCNative(IntPtr hWnd, IntPtr hDc);
        public static int ReleaseDC(IntPtr hWnd, IntPtr hDc) => IsWindows ? ReleaseDCNative(hWnd, hDc) : default(int);
        [DllImport("user32.dll", EntryPoint = "RedrawWindow")] private static extern bool RedrawWindowNative(HandleRef hWnd, IntPtr lprcUpdate, HandleRef hrgnUpdate, RedrawWindows flags);
        public static bool RedrawWindow(HandleRef hWnd, IntPtr lprcUpdate, HandleRef hrgnUpdate, RedrawWindows flags) => IsWindows ? RedrawWindowNative(hWnd, lprcUpdate, hrgnUpdate, flags) : default(bool);
        [DllImport("user32.dll", EntryPoint = "ReleaseCapture")] private static extern bool ReleaseCaptureNative();
        public static bool ReleaseCapture() => IsWindows ? ReleaseCaptureNative() : default(bool);
        [DllImport("user32.dll", EntryPoint = "HideCaret")] private static extern bool HideCaretNative(HandleRef hWnd);
        public static bool HideCaret(HandleRef hWnd) => IsWindows ? HideCaretNative(hWnd) : default(bool);
        [DllImport("user32.dll", EntryPoint = "AnimateWindow")] private static extern bool AnimateWindowNative(HandleRef hWnd, int time, AnimateWindows flags);
        public static bool AnimateWindow(HandleRef hWnd, int time, AnimateWindows flags) => IsWindows ? AnimateWindowNative(hWnd, time, flags) : default(bool);
        [DllImport("user32.dll", CharSet = CharSet.Unicode, EntryPoint = "FindWindow")] private static extern IntPtr FindWindowNative(string className, string windowName);
        public static IntPtr FindWindow(string className, string windowName) => IsWindows ? FindWindowNative(className, windowName) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "SetForegroundWindow")] private static extern bool SetForegroundWindowNative(IntPtr hWnd);
        public static bool SetForegroundWindow(IntPtr hWnd) => IsWindows ? SetForegroundWindowNative(hWnd) : default(bool);
        [DllImport("user32.dll", EntryPoint = "SetActiveWindow")] private static extern IntPtr SetActiveWindowNative(IntPtr hWnd);
        public static IntPtr SetActiveWindow(IntPtr hWnd) => IsWindows ? SetActiveWindowNative(hWnd) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "SetFocus")] private static extern IntPtr SetFocusNative(IntPtr hWnd);
        public static IntPtr SetFocus(IntPtr hWnd) => IsWindows ? SetFocusNative(hWnd) : default(IntPtr);
        [DllImport("user32.dll", CharSet = CharSet.Unicode, EntryPoint = "RegisterWindowMessage")] private static extern int RegisterWindowMessageNative(string message);
        public static int RegisterWindowMessage(string message) => IsWindows ? RegisterWindowMessageNative(message) : default(int);
        [DllImport("user32.dll", EntryPoint = "MonitorFromWindow")] private static extern IntPtr MonitorFromWindowNative(IntPtr hWnd, int flags);
        public static IntPtr MonitorFromWindow(IntPtr hWnd, int flags) => IsWindows ? MonitorFromWindowNative(hWnd, flags) : default(IntPtr);
        [DllImport("user32.dll", EntryPoint = "UpdateLayeredWindow")] private static extern bool UpdateLayeredWindowNative(IntPtr hWnd, IntPtr hdcDst, ref POINT pptDst, ref SIZE psize, IntPtr hdcSrc, ref POINT pprSrc, int crKey, ref BlendFunction pblend, UpdateLayeredWindowFlags flags);
        public static bool UpdateLayeredWindow(IntPtr hWnd, IntPtr hdcDst, ref POINT pptDst, ref SIZE psize, IntPtr hdcSrc, ref POINT pprSrc, int crKey, ref BlendFunction pblend, UpdateLayeredWindowFlags flags) => IsWindows ? UpdateLayeredWindowNative(hWnd, hdcDst, ref pptDst, ref psize, hdcSrc, ref pprSrc, crKey, ref pblend, flags) : default(bool);
        [DllImport("user32.dll", EntryPoint = "IsProcessDPIAware")] private static extern bool IsProcessDPIAwareNative();
        public static bool IsProcessDPIAware() => IsWindows ? IsProcessDPIAwareNative() : default(bool);
        [DllImport("user32.dll", EntryPoint = "SetProcessDPIAware")] private static extern bool SetProcessDPIAwareNative();
        public static bool SetProcessDPIAware() => IsWindows ? SetProcessDPIAwareNative() : default(bool);
        [DllImport("gdi32.dll", EntryPoint = "CreateCompatibleDC")] private static extern IntPtr CreateCompatibleDCNative(IntPtr hDc);
        public static IntPtr CreateCompatibleDC(IntPtr hDc) => IsWindows ? CreateCompatibleDCNative(hDc) : default(IntPtr);
        [DllImport("gdi32.dll", EntryPoint = "DeleteDC")] private static extern bool DeleteDCNative(IntPtr hDc);
        public static bool DeleteDC(IntPtr hDc) => IsWindows ? DeleteDCNative(hDc) : default(bool);
        [DllImport("gdi32.dll", EntryPoint = "SelectObject")] private static extern IntPtr SelectObjectNative(IntPtr hDc, IntPtr hObject);
        public static IntPtr SelectObject(IntPtr hDc, IntPtr hObject) => IsWindows ? SelectObjectNative(hDc, hObject) : default(IntPtr);
        [DllImport("gdi32.dll", EntryPoint = "DeleteObject")] private static extern bool DeleteObjectNative(IntPtr hObject);
        public static bool DeleteObject(IntPtr hObject) => IsWindows ? DeleteObjectNative(hObject) : default(bool);
        [DllImport("gdi32.dll", EntryPoint = "GetDeviceCaps")] private static extern int GetDeviceCapsNative(IntPtr hDc, DeviceCap index);
        public static int GetDeviceCaps(IntPtr hDc, DeviceCap index) => IsWindows ? GetDeviceCapsNative(hDc, index) : default(int);
        [DllImport("dwmapi.dll", EntryPoint = "DwmIsCompositionEnabled")] private static extern int DwmIsCompositionEnabledNative(out bool enabled);
        private static int DwmIsCompositionEnabled(out bool enabled) { if (IsWindows) return DwmIsCompositionEnabledNative(out enabled); enabled = default; return default(int); }
        [DllImport("dwmapi.dll", EntryPoint = "DwmExtendFrameIntoClientArea")] private static extern int DwmExtendFrameIntoClientAreaNative(HandleRef hWnd, ref MARGINS margins);
        public static int DwmExtendFrameIntoClientArea(HandleRef hWnd, ref MARGINS margins) => IsWindows ? DwmExtendFrameIntoClientAreaNative(hWnd, ref margins) : default(int);
        [DllImport("dwmapi.dll", EntryPoint = "DwmSetWindowAttribute")] private static extern int DwmSetWindowAttributeNative(HandleRef hWnd, DwmWindowAttributes attribute, ref DwmNcRenderingPolicy value, int size);
        public static int DwmSetWindowAttribute(HandleRef hWnd, DwmWindowAttributes attribute, ref DwmNcRenderingPolicy value, int size) => IsWindows ? DwmSetWindowAttributeNative(hWnd, attribute, ref value, size) : default(int);
        [DllImport("shcore.dll", EntryPoint = "GetDpiForMonitor")] private static extern int GetDpiForMonitorNative(IntPtr hMonitor, MonitorDpiType dpiType, out uint dpiX, out uint dpiY);
        public static int GetDpiForMonitor(IntPtr hMonitor, MonitorDpiType dpiType, out uint dpiX, out uint dpiY) { if (IsWindows) return GetDpiForMonitorNative(hMonitor, dpiType, out dpiX, out dpiY); dpiX = default; dpiY = default; return default(int); }
        [DllImport("shcore.dll", EntryPoint = "GetProcessDpiAwareness")] private static extern int GetProcessDpiAwarenessNative(IntPtr hProcess, out ProcessDpiAwareness value);
        public static int GetProcessDpiAwareness(IntPtr hProcess, out ProcessDpiAwareness value) { if (IsWindows) return GetProcessDpiAwarenessNative(hProcess, out value); value = default; return default(int); }
        [DllImport("shcore.dll", EntryPoint = "SetProcessDpiAwareness")] private static extern int SetProcessDpiAwarenessNative(ProcessDpiAwareness value);
        public static int SetProcessDpiAwareness(ProcessDpiAwareness value) => IsWindows ? SetProcessDpiAwarenessNative(value) : default(int);
        [DllImport("shell32.dll", EntryPoint = "SHAppBarMessage")] private static extern IntPtr SHAppBarMessageNative(ABMsg message, ref APPBARDATA data);
        public static IntPtr SHAppBarMessage(ABMsg message, ref APPBARDATA data) => IsWindows ? SHAppBarMessageNative(message, ref data) : default(IntPtr);
        [DllImport("shell32.dll", CharSet = CharSet.Unicode, EntryPoint = "SHFileOperation")] private static extern int SHFileOperationNative(ref SHFILEOPSTRUCT fileOp);
        public static int SHFileOperation(ref SHFILEOPSTRUCT fileOp) => IsWindows ? SHFileOperationNative(ref fileOp) : default(int);
        [DllImport("shell32.dll", EntryPoint = "SHOpenFolderAndSelectItems")] private static extern int SHOpenFolderAndSelectItemsNative(IntPtr pidlFolder, uint cidl, IntPtr[] apidl, OpenFolderAndSelectItems flags);
        public static int SHOpenFolderAndSelectItems(IntPtr pidlFolder, uint cidl, IntPtr[] apidl, OpenFolderAndSelectItems flags) => IsWindows ? SHOpenFolderAndSelectItemsNative(pidlFolder, cidl, apidl, flags) : default(int);
        [DllImport("shell32.dll", CharSet = CharSet.Unicode, EntryPoint = "ILCreateFromPath")] private static extern IntPtr ILCreateFromPathNative(string path);
        public static IntPtr ILCreateFromPath(string path) => IsWindows ? ILCreateFromPathNative(path) : default(IntPtr);
        [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, EntryPoint = "GdipDrawDriverString")] private static extern int GdipDrawDriverStringNative(HandleRef graphics, string text, int length, HandleRef font, HandleRef brush, POINTF[] positions, DriverStringOptions flags, HandleRef matrix);
        public static int GdipDrawDriverString(HandleRef graphics, string text, int length, HandleRef font, HandleRef brush, POINTF[] positions, DriverStringOptions flags, HandleRef matrix) => IsWindows ? GdipDrawDriverStringNative(graphics, text, length, font, brush, positions, flags, matrix) : default(int);
        [DllImport("gdiplus.dll", EntryPoint = "GdipDrawImageRectRect")] private static extern int GdipDrawImageRectRectNative(HandleRef graphics, HandleRef image, float dstX, float dstY, float dstWidth, float dstHeight, float srcX, float srcY, float srcWidth, float srcHeight, int srcUnit, HandleRef imageAttributes, Graphics.DrawImageAbort callback, HandleRef callbackData);
        public static int GdipDrawImageRectRect(HandleRef graphics, HandleRef image, float dstX, float dstY, float dstWidth, float dstHeight, float srcX, float srcY, float srcWidth, float srcHeight, int srcUnit, HandleRef imageAttributes, Graphics.DrawImageAbort callback, HandleRef callbackData) => IsWindows ? GdipDrawImageRectRectNative(graphics, image, dstX, dstY, dstWidth, dstHeight, srcX, srcY, srcWidth, srcHeight, srcUnit, imageAttributes, callback, callbackData) : default(int);
    }
}
