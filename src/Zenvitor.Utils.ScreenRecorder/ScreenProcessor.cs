using System;
using System.Windows.Forms;
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// Coordinates here are virtual-screen ones; the combined rectangle always includes the origin.
    /// </summary>
    public static class ScreenProcessor
    {
        private static int screenCount = 0;
        private static Rectangle allScreenBounds = Rectangle.Empty;

        /// <summary>
        /// Get all screen bounds
        /// </summary>
        public static Rectangle GetAllScreenBounds()
        {
            // The cache is reused while the screen count is unchanged, so moving or resizing a
            // monitor without adding or removing one keeps old bounds.
            if (screenCount == Screen.AllScreens.Length && allScreenBounds != Rectangle.Empty)
            {
                return allScreenBounds;
            }

            //Figure out the size of all screens sticked
            Rectangle allScreenRect = Rectangle.Empty;
            foreach (Screen screen in Screen.AllScreens)
            {
                //X and Y are the coordinates of upper-left angle in MS .Net API
                if (screen.Bounds.Left < allScreenRect.Left)
                {
                    // Keeps the right edge fixed while moving the left edge out.
                    int oldRight = allScreenRect.Right;
                    allScreenRect.X = screen.Bounds.Left;
                    allScreenRect.Width = oldRight - allScreenRect.X;
                }
                if (screen.Bounds.Top < allScreenRect.Top)
                {
                    int oldBottom = allScreenRect.Bottom;
                    allScreenRect.Y = screen.Bounds.Top;
                    allScreenRect.Height = oldBottom - allScreenRect.Y;
                }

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
        /// return the bounds of the screen that holds ctrl, or of the primary screen
        /// </summary>
        /// <param name="client">Convert to all-screen client coordinates</param>
        public static Rectangle GetControlInsideScreenBounds(Control ctrl, bool client)
        {
            // Before the handle exists the screen cannot be found from the control, so the primary
            // screen is used.
            Rectangle rectScreen = (ctrl == null || !ctrl.IsHandleCreated) ?
                Screen.PrimaryScreen.Bounds : Screen.FromControl(ctrl).Bounds;
            if (client)
            {
                return ScreenProcessor.AllScreenToClient(rectScreen);
            }
            return rectScreen;
        }

        /// <summary>
        /// Get the screen with the device name
        /// </summary>
        public static Screen GetScreenByDeviceName(string deviceName)
        {
            if (!string.IsNullOrEmpty(deviceName))
            {
                foreach (Screen screen in Screen.AllScreens)
                {
                    if (screen.DeviceName == deviceName)
                    {
                        return screen;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Convert global screen point to start point of all-screen rectangle
        /// </summary>
        public static Point AllScreenToClient(Point pt)
        {
            // Example: with a screen left of the primary at x -1920, point (0,10) becomes
            // (1920,10).
            Rectangle rectScreen = GetAllScreenBounds();
            pt.Offset(-rectScreen.Left, -rectScreen.Top);
            return pt;
        }

        /// <summary>
        /// Convert start point of all-screen rectangle to global screen point
        /// </summary>
        public static Point ClientToAllScreen(Point pt)
        {
            Rectangle rectScreen = GetAllScreenBounds();
            pt.Offset(rectScreen.Left, rectScreen.Top);
            return pt;
        }

        /// <summary>
        /// Convert global screen point to start point of all-screen rectangle
        /// </summary>
        public static Rectangle AllScreenToClient(Rectangle rect)
        {
            Rectangle rectScreen = GetAllScreenBounds();
            rect.Offset(-rectScreen.Left, -rectScreen.Top);
            return rect;
        }

        /// <summary>
        /// Convert start point of all-screen rectangle to global screen point
        /// </summary>
        public static Rectangle ClientToAllScreen(Rectangle rect)
        {
            Rectangle rectScreen = GetAllScreenBounds();
            rect.Offset(rectScreen.Left, rectScreen.Top);
            return rect;
        }
    }
}
