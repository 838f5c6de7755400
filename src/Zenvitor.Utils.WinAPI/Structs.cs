using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    [StructLayout(LayoutKind.Sequential)]
    public struct RECT
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public Point Location
        {
            get { return new Point(Left, Top); }
        }

        public Size Size
        {
            get { return new Size(Right - Left, Bottom - Top); }
        }

        public Rectangle ToRectangle()
        {
            return Rectangle.FromLTRB(Left, Top, Right, Bottom);
        }
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct POINT
    {
        public int X;
        public int Y;

        public POINT(Point point)
        {
            X = point.X;
            Y = point.Y;
        }
    }

    /// <summary>
    /// ICONINFO of CreateIconIndirect.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct IconInfo
    {
        public bool fIcon;
        public int xHotspot;
        public int yHotspot;
        public IntPtr hbmMask;
        public IntPtr hbmColor;
    }

    /// <summary>
    /// COPYDATASTRUCT, the lParam of WM_COPYDATA.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct CopyDataStruct
    {
        public IntPtr dwData;
        public int cbData;
        public IntPtr lpData;
    }

    /// <summary>
    /// STYLESTRUCT, the lParam of WM_STYLECHANGING and WM_STYLECHANGED.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct STYLESTRUCT
    {
        public uint styleOld;
        public uint styleNew;
    }

    public enum WindowsMessages : uint
    {
        WM_LBUTTONDOWN = 0x0201,
        WM_LBUTTONUP = 0x0202,
    }

    /// <summary>
    /// GetDeviceCaps indexes.
    /// </summary>
    public enum DeviceCaps
    {
        LOGPIXELSX = 88,
        LOGPIXELSY = 90,
    }
}
