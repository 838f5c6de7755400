/*
 * Answers multi-monitor geometry questions over System.Windows.Forms.Screen. It finds which screen
 * holds a point, window or control, builds the union rectangle of all screens, and converts
 * between desktop coordinates and coordinates relative to that union's top-left corner. Two
 * caches, the device-name list and the union rectangle, are tied to screenCount, and ScreenCount
 * and GetAllScreenDevices reset them when the live screen count changes. The static constructor
 * logs each screen's name, primary flag and bounds once and reports each resolution under
 * "screen_resolution". Lookups that find no match fall back to the primary screen.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Zenvitor.LightEditorPro.Helpers
{
    static class ScreenHelper
    {
        private static readonly ILog log;
        private static Rectangle allScreenBounds;
        private static List<string> screenDevices;
        /// <summary>
        /// Starts at 0, so GetAllScreenBounds never returns its cache until ScreenCount or
        /// GetAllScreenDevices has recorded the live count.
        /// </summary>
        private static int screenCount;

        static ScreenHelper()
        {
            log = LogManager.GetLogger(typeof(ScreenHelper));
            allScreenBounds = Rectangle.Empty;
            screenDevices = new List<string>();
            screenCount = 0;

            log.Info("Screen details:");

            foreach (var scn in Screen.AllScreens)
            {
                log.InfoFormat("Screen {0}, {1}, {2}-{3}-{4}-{5}", scn.DeviceName, scn.Primary, scn.Bounds.Left, scn.Bounds.Top, scn.Bounds.Width, scn.Bounds.Height);

                // Reported once per screen as width-height, for example "1920-1080".
                BehaviorStatistics.RealTimeSetDataNew("screen_resolution", string.Format("{0}-{1}", scn.Bounds.Width, scn.Bounds.Height));
            }
        }

        public static int ScreenCount
        {
            get
            {
                // Updating the count here also clears the caches so later calls rebuild them.
                if (screenCount != Screen.AllScreens.Length)
                {
                    screenCount = Screen.AllScreens.Length;
                    screenDevices.Clear();
                    allScreenBounds = Rectangle.Empty;
                }
                return screenCount;
            }
        }

        public static Screen DefaultScreen
        {
            get
            {
                return Screen.PrimaryScreen;
            }
        }


        public static string[] GetAllScreenDevices()
        {
            // The list is rebuilt when the count changed or the list is empty. The union cache is
            // dropped too, because the layout may have changed. Callers get a fresh array, not the
            // cached list.
            if (screenCount != Screen.AllScreens.Length || screenDevices.Count == 0)
            {
                screenDevices.Clear();
                foreach (Screen scn in Screen.AllScreens)
                {
                    screenDevices.Add(GetScreenDeviceName(scn));
                }
                screenCount = screenDevices.Count;
                allScreenBounds = Rectangle.Empty;
            }

            return screenDevices.ToArray();
        }

        public static Rectangle GetAllScreenBounds()
        {
            // The cache is used only while the count still matches; a cached Rectangle.Empty
            // counts as not yet computed.
            if (screenCount == Screen.AllScreens.Length && allScreenBounds != Rectangle.Empty)
                return allScreenBounds;

            // The union starts at Rectangle.Empty, so (0,0) is always inside it. Example: primary
            // (0,0,1920,1080) plus (-1280,0,1280,1024) on its left. The first screen widens the
            // union to (0,0,1920,1080); the second moves X to -1280 while Right stays 1920, giving
            // (-1280,0,3200,1080).
            Rectangle rect = Rectangle.Empty;

            foreach (Screen scn in Screen.AllScreens)
            {
                if (scn.Bounds.Left < rect.Left)
                {
                    var r = rect.Right;
                    // Right is captured first so the right edge stays put when the left edge
                    // moves.
                    rect.X = scn.Bounds.Left;
                    rect.Width = r - rect.X;
                }

                if (scn.Bounds.Top < rect.Top)
                {
                    var b = rect.Bottom;
                    rect.Y = scn.Bounds.Top;
                    rect.Height = b - rect.Y;
                }

                if (rect.Right < scn.Bounds.Right)
                {
                    rect.Width = scn.Bounds.Right - rect.Left;
                }
                if (rect.Bottom < scn.Bounds.Bottom)
                {
                    rect.Height = scn.Bounds.Bottom - rect.Top;
                }
            }

            allScreenBounds = rect;

            return allScreenBounds;
        }

        public static Rectangle GetPointInsideScreenBounds(Point pt)
        {
            foreach (var item in Screen.AllScreens)
            {
                // Rectangle.Contains excludes the right and bottom edges, so an x equal to Right
                // belongs to the next screen or falls back to the primary.
                if (item.Bounds.Contains(pt))
                {
                    return item.Bounds;
                }
            }

            return Screen.PrimaryScreen.Bounds;
        }

        public static Rectangle GetPointInsideScreenBounds(int x, int y)
        {
            return GetPointInsideScreenBounds(new Point(x, y));
        }

        public static Rectangle GetHandleInsideScreenBounds(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
                return Screen.PrimaryScreen.Bounds;

            return Screen.FromHandle(handle).Bounds;
        }

        public static Rectangle GetPointInsideScreenWorkingArea(Point pt)
        {
            foreach (var item in Screen.AllScreens)
            {
                if (item.Bounds.Contains(pt))
                {
                    return item.WorkingArea;
                }
            }

            return Screen.PrimaryScreen.WorkingArea;
        }

        public static Rectangle GetHandleInsideScreenWorkingArea(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
                return Screen.PrimaryScreen.WorkingArea;

            return Screen.FromHandle(handle).WorkingArea;
        }

        public static Rectangle GetControlInsideScreenBounds(Control ctrl, bool client)
        {
            Rectangle rect = ctrl == null ? Screen.PrimaryScreen.Bounds : Screen.FromControl(ctrl).Bounds;

            // With client set, the rectangle is shifted into union-relative coordinates by
            // AllScreenToClient.
            return client ? AllScreenToClient(rect) : rect;
        }

        public static Rectangle GetControlInsideWorkingArea(Control ctrl, bool client)
        {
            Rectangle rect = ctrl == null ? Screen.PrimaryScreen.WorkingArea : Screen.FromControl(ctrl).WorkingArea;

            return client ? AllScreenToClient(rect) : rect;
        }

        public static Rectangle GetHandleInsideScreenBounds(IntPtr handle, bool client)
        {
            Rectangle rect = handle == IntPtr.Zero ? Screen.PrimaryScreen.Bounds : Screen.FromHandle(handle).Bounds;

            return client ? AllScreenToClient(rect) : rect;
        }

        public static Screen GetScreenByDeviceName(string deviceName)
        {
            if (!string.IsNullOrEmpty(deviceName))
            {
                foreach (var item in Screen.AllScreens)
                {
                    // Compares trimmed names, so a name from GetAllScreenDevices matches. Null or
                    // empty input returns null.
                    if (GetScreenDeviceName(item) == deviceName)
                    {
                        return item;
                    }
                }
            }

            return null;
        }

        public static Point AllScreenToClient(Point pt)
        {
            var bnd = GetAllScreenBounds();
            // Example: with union left -1280 and top 0, desktop point (-1280,10) becomes (0,10);
            // ClientToAllScreen reverses this.
            pt.Offset(-bnd.Left, -bnd.Top);
            return pt;
        }

        public static Point ClientToAllScreen(Point pt)
        {
            var bnd = GetAllScreenBounds();
            pt.Offset(bnd.Left, bnd.Top);
            return pt;
        }

        public static Rectangle AllScreenToClient(Rectangle rect)
        {
            var bnd = GetAllScreenBounds();
            rect.Offset(-bnd.Left, -bnd.Top);
            return rect;
        }

        public static Rectangle ClientToAllScreen(Rectangle rect)
        {
            var bnd = GetAllScreenBounds();
            rect.Offset(bnd.Left, bnd.Top);
            return rect;
        }

        public static string GetScreenDeviceName(Screen screen)
        {
            if (screen != null)
            {
                string devname = screen.DeviceName;
                // Everything from the first NUL character on is dropped, and a null screen gives
                // an empty string.
                int index = devname.IndexOf('\0');
                if (index >= 0 && index < devname.Length)
                {
                    return devname.Substring(0, index);
                }
                else
                {
                    return devname;
                }
            }

            return "";
        }

        public static Rectangle GetScreenBounds(string screenDeviceName)
        {
            if (string.IsNullOrEmpty(screenDeviceName))
                return Screen.PrimaryScreen.Bounds;

            foreach (var scn in Screen.AllScreens)
            {
                // Prefix match on the raw name, so a trimmed name still matches. The first screen
                // in AllScreens order whose name starts with the argument wins, and no match gives
                // the primary screen.
                if (scn.DeviceName.StartsWith(screenDeviceName))
                {
                    return scn.Bounds;
                }
            }

            return Screen.PrimaryScreen.Bounds;
        }

        public static bool CheckScreenDeviceValid(string deviceName)
        {
            // Exact comparison with the raw DeviceName, unlike the trimmed comparison in
            // GetScreenByDeviceName.
            return !string.IsNullOrEmpty(deviceName) && Screen.AllScreens.Any(scn => scn.DeviceName == deviceName);
        }
    }
}
