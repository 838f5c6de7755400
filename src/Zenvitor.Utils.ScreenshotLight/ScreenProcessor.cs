using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight
{
    static class ScreenProcessor
    {
        static int screenCount = 0;
        static Rectangle allScreenBounds = Rectangle.Empty;

        static ScreenProcessor()
        {
            Logger.Info("Screen details:");
            foreach (Screen s in Screen.AllScreens)
            {
                Logger.InfoFormat("Screen {0}, {1}, {2}-{3}-{4}-{5}", s.DeviceName, s.Primary, s.Bounds.Left, s.Bounds.Top, s.Bounds.Width, s.Bounds.Height);
            }
        }

        /// <summary>
        /// Return bounds of all screen.
        /// </summary>
        public static Rectangle GetAllScreenBounds()
        {
            if (screenCount == Screen.AllScreens.Length && allScreenBounds != Rectangle.Empty) return allScreenBounds;

            // Starting from Rectangle.Empty puts (0,0) inside the union, so the union always
            // includes the origin. Screens (-1920,0,1920,1080) and (0,0,1920,1080) give
            // (-1920,0,3840,1080).
            Rectangle allScreenRect = Rectangle.Empty;

            foreach (Screen screen in Screen.AllScreens)
            {
                if (screen.Bounds.Left < allScreenRect.Left)
                {
                    // Keep the old right edge while the left edge moves outward. Setting X alone
                    // would shift the whole rectangle instead of widening it.
                    int right = allScreenRect.Right;
                    allScreenRect.X = screen.Bounds.Left;
                    allScreenRect.Width = right - allScreenRect.X;
                }

                if (screen.Bounds.Top < allScreenRect.Top)
                {
                    // Same as the left edge: keep the bottom fixed while the top moves up.
                    int bottom = allScreenRect.Bottom;
                    allScreenRect.Y = screen.Bounds.Top;
                    allScreenRect.Height = bottom - allScreenRect.Y;
                }

                // Right and bottom only grow once the left and top are settled, so width and
                // height are measured from the current origin.
                if (allScreenRect.Right < screen.Bounds.Right)
                {
                    allScreenRect.Width = screen.Bounds.Right - allScreenRect.Left;
                }
                if (allScreenRect.Bottom < screen.Bounds.Bottom)
                {
                    allScreenRect.Height = screen.Bounds.Bottom - allScreenRect.Top;
                }
            }

            allScreenBounds = allScreenRect;

            return allScreenBounds;
        }

        /// <summary>
        /// Get the bounds of screen belongs to the control. Return primary screen bounds if the control is null or invisible.
        /// </summary>
        public static Rectangle GetControlInsideScreenBounds(Control ctrl, bool client)
        {
            Rectangle rect;
            // Without a created handle, the primary screen is used instead of asking which screen
            // holds the control.
            if (ctrl == null || !ctrl.IsHandleCreated)
                rect = Screen.PrimaryScreen.Bounds;
            else
                rect = Screen.FromControl(ctrl).Bounds;

            // Client coordinates are relative to the top-left of the combined bounds of all
            // screens.
            if (client)
                return AllScreenToClient(rect);
            else
                return rect;
        }

        /// <summary>
        /// Get the working area of screen belongs to the control. Return primary screen working area if the control is null or invisible.
        /// </summary>
        public static Rectangle GetControlInsideWorkingArea(Control ctrl)
        {
            Rectangle rect;
            if (ctrl == null || !ctrl.IsHandleCreated)
                rect = Screen.PrimaryScreen.WorkingArea;
            else
                rect = Screen.FromControl(ctrl).WorkingArea;

            return rect;
        }

        /// <summary>
        /// Get the screen whose device name is specific deviceName. Return null if the screen is not found.
        /// </summary>
        public static Screen GetScreenByDeviceName(string deviceName)
        {
            if (!string.IsNullOrEmpty(deviceName))
                foreach (Screen screen in Screen.AllScreens)
                    if (screen.DeviceName == deviceName)
                        return screen;

            return null;
        }

        /// <summary>
        /// Convert a point from All Screen coordinate system to client coordinate system.
        /// </summary>
        public static Point AllScreenToClient(Point pt)
        {
            Rectangle rect = GetAllScreenBounds();

            // The origin moves to the top-left of all screens. With bounds left -1920, (-1900,10)
            // becomes (20,10).
            pt.Offset(-rect.Left, -rect.Top);

            return pt;
        }

        /// <summary>
        /// Convert a point from client coordinate system to All Screen coordinate system.
        /// </summary>
        public static Point ClientToAllScreen(Point pt)
        {
            Rectangle rect = GetAllScreenBounds();

            // This is the inverse of AllScreenToClient, so (20,10) goes back to (-1900,10).
            pt.Offset(rect.Left, rect.Top);

            return pt;
        }


        /// <summary>
        /// Convert a rectangle from All Screen coordinate system to client coordinate system.
        /// </summary>
        public static Rectangle AllScreenToClient(Rectangle rect)
        {
            Rectangle bounds = GetAllScreenBounds();

            // Only the location shifts; the size is unchanged.
            rect.Offset(-bounds.Left, -bounds.Top);

            return rect;
        }

        /// <summary>
        /// Convert a rectangle from client coordinate system to All Screen coordinate system.
        /// </summary>
        public static Rectangle ClientToAllScreen(Rectangle rect)
        {
            Rectangle bounds = GetAllScreenBounds();

            rect.Offset(bounds.Left, bounds.Top);

            return rect;
        }
    }
}
