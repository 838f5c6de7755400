/*
 * Reports on the connected displays through the Windows Forms Screen API. It finds which monitor
 * holds a point, window handle or control, that monitor's bounds or working area, and the union
 * rectangle spanning all monitors. It also converts between desktop coordinates and coordinates
 * measured from the union's top-left corner. Device names, the screen count and the union
 * rectangle are cached in static fields that ScreenCount, GetAllScreenDevices and
 * GetAllScreenBounds share. The cache is refreshed only when Screen.AllScreens reports a different
 * count. Point, zero-handle and name lookups that find no match fall back to the primary screen;
 * GetScreenByDeviceName returns null instead.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Media.Imaging;
using log4net;


namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class ScreenHelper
    {
        static ILog log;
        /// <summary>
        /// Rectangle.Empty here means "not computed yet". Whenever the screen count changes it is
        /// reset to that value, forcing GetAllScreenBounds to recompute.
        /// </summary>
        private static Rectangle allScreenBounds;
        /// <summary>
        /// Holds device names already trimmed by GetScreenDeviceName, in Screen.AllScreens order.
        /// </summary>
        private static List<string> screenDevices;
        private static int screenCount;
        /// <summary>
        /// Runs once, on first use of the class. It only logs the layout and reports each
        /// resolution; the caches start empty and are filled lazily.
        /// </summary>
        static ScreenHelper()
        {
            log = LogManager.GetLogger(typeof(ScreenHelper));
            allScreenBounds = Rectangle.Empty;
            screenDevices = new List<string>();
            screenCount = 0;
            //获取所有屏幕信息
            log.Info("Screen details:");
            foreach (var scn in Screen.AllScreens)
            {
                log.InfoFormat("Screen {0}, {1}, {2}-{3}-{4}-{5}",
                    scn.DeviceName, scn.Primary, scn.Bounds.Left, scn.Bounds.Top,
                    scn.Bounds.Width, scn.Bounds.Height);
                // Each monitor's resolution is reported as a width-height string such as
                // "1920-1080" under the key screen_resolution.
                BehaviorStatistics.RealTimeSetDataNew("screen_resolution",
                    string.Format("{0}-{1}", scn.Bounds.Width, scn.Bounds.Height));
            }
        }

        /// <summary>
        /// 获取目前可用的屏幕数量
        /// </summary>
        public static int ScreenCount
        {
            get
            {
                // A change in monitor count also clears the cached union rectangle, so the next
                // GetAllScreenBounds call reflects the new layout.
                if (screenCount != Screen.AllScreens.Length)
                {
                    screenCount = Screen.AllScreens.Length;
                    allScreenBounds = Rectangle.Empty;
                }

                return screenCount;
            }
        }

        /// <summary>
        /// 默认屏幕，通常为第一个添加的显示器
        /// </summary>
        public static Screen DefaultScreen
        {
            get { return Screen.PrimaryScreen; }
        }

        /// <summary>
        /// 获取所有屏幕的名称
        /// </summary>
        /// <returns></returns>
        public static string[] GetAllScreenDevices()
        {
            // The name list is rebuilt when the count differs or when it has never been filled.
            // The count and union cache are updated together so all three stay consistent.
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

            // Returns a copy, so callers cannot change the cached list.
            return screenDevices.ToArray();
        }

        /// <summary>
        /// 获取所有屏幕的边框
        /// </summary>
        /// <returns></returns>
        public static Rectangle GetAllScreenBounds()
        {
            // The cache is keyed only on the monitor count. A resolution or arrangement change
            // that keeps the same count returns the previously stored rectangle.
            if (screenCount == Screen.AllScreens.Length && !allScreenBounds.Equals(Rectangle.Empty))
            {
                return allScreenBounds;
            }

            // Starts from an empty rectangle at the origin and grows it to cover each screen.
            // Example: screens at (-1920,0,1920,1080) and (0,0,2560,1440). The first screen sets X
            // -1920, width 1920 and height 1080. The second widens it to 2560-(-1920) = 4480 and
            // raises the height to 1440, giving (-1920,0,4480,1440).
            Rectangle bound = Rectangle.Empty;
            foreach (Screen screen in System.Windows.Forms.Screen.AllScreens)
            {
                if (screen.Bounds.Left < bound.Left)
                {
                    int right = bound.Right;
                    bound.X = screen.Bounds.Left;
                    bound.Width = right - bound.X;
                }

                if (screen.Bounds.Top < bound.Top)
                {
                    int bottom = bound.Bottom;
                    bound.Y = screen.Bounds.Top;
                    bound.Height = bottom - bound.Y;
                }

                if (bound.Right < screen.Bounds.Right)
                {
                    bound.Width = screen.Bounds.Right - bound.Left;
                }

                if (bound.Bottom < screen.Bounds.Bottom)
                {
                    bound.Height = screen.Bounds.Bottom - bound.Top;
                }
            }

            allScreenBounds = bound;
            return allScreenBounds;
        }

        /// <summary>
        /// 通过点获取包含这个点的显示器
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static Rectangle GetPointInsideScreenBounds(Point pt)
        {
            // The first screen whose bounds contain the point wins. Points in a gap between
            // monitors or off every screen return the primary screen's bounds.
            foreach (Screen scn in Screen.AllScreens)
            {
                if (scn.Bounds.Contains(pt))
                {
                    return scn.Bounds;
                }
            }

            return Screen.PrimaryScreen.Bounds;
        }

        /// <summary>
        /// 通过坐标获取包含该坐标的显示器
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public static Rectangle GetPointInsideScreenBounds(int x, int y)
        {
            return GetPointInsideScreenBounds(new Point(x, y));
        }

        /// <summary>
        /// 根据窗口句柄获取包含句柄的显示器
        /// </summary>
        /// <param name="handle"></param>
        /// <returns></returns>
        public static Rectangle GetHandleInsideScreenBounds(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
            {
                return Screen.PrimaryScreen.Bounds;
            }
            // Screen.FromHandle picks the monitor holding the largest part of the window.
            return Screen.FromHandle(handle).Bounds;
        }

        /// <summary>
        /// 根据传入的坐标获取包含坐标的工作区
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static Rectangle GetPointInsideScreenWorkingArea(Point pt)
        {
            foreach (Screen scn in Screen.AllScreens)
            {
                if (scn.Bounds.Contains(pt))
                {
                    return scn.WorkingArea;
                }
            }

            return Screen.PrimaryScreen.WorkingArea;
        }

        /// <summary>
        /// 根据窗体句柄获取包含窗体的工作区
        /// </summary>
        /// <param name="handle"></param>
        /// <returns></returns>
        public static Rectangle GetHandleInsideScreenWorkingArea(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
            {
                return Screen.PrimaryScreen.WorkingArea;
            }

            return Screen.FromHandle(handle).WorkingArea;
        }

        /// <summary>
        /// 获取传入控件所在的显示器，传入null时返回主显示器
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="client">是否是客户端坐标系下的坐标</param>
        /// <returns></returns>
        public static Rectangle GetControlInsideScreenBounds(Control ctrl, bool client)
        {
            // With client set, the rectangle is shifted so the union's top-left becomes (0,0). For
            // example, with the union starting at -1920, the primary screen's (0,0) becomes
            // (1920,0).
            Rectangle rect = ctrl == null ? Screen.PrimaryScreen.Bounds : Screen.FromControl(ctrl).Bounds;
            if (client)
            {
                return AllScreenToClient(rect);
            }

            return rect;
        }

        /// <summary>
        /// 获取传入控件所在显示器的工作区
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="client">是否是客户端坐标系下的坐标</param>
        /// <returns></returns>
        public static Rectangle GetControlInsideWorkingArea(Control ctrl, bool client)
        {
            Rectangle rect = ctrl == null ? Screen.PrimaryScreen.WorkingArea : Screen.FromControl(ctrl).WorkingArea;
            if (client)
            {
                return AllScreenToClient(rect);
            }

            return rect;
        }

        /// <summary>
        /// 在句柄和坐标系的基础上加上客户端的转换
        /// </summary>
        /// <param name="handle"></param>
        /// <param name="client">是否把窗体所在显示器的边框位置转换为客户端坐标系</param>
        /// <returns></returns>
        public static Rectangle GetHandleInsideScreenBounds(this IntPtr handle, bool client)
        {
            // An extension method on IntPtr, so it can be called as
            // handle.GetHandleInsideScreenBounds(true). Unlike the one-argument overload, it can
            // return union-relative coordinates.
            Rectangle rect = handle == IntPtr.Zero ? Screen.PrimaryScreen.Bounds : Screen.FromHandle(handle).Bounds;
            if (client)
            {
                return AllScreenToClient(rect);
            }

            return rect;
        }

        /// <summary>
        /// 通过屏幕名获取该屏幕实例
        /// </summary>
        /// <param name="deviceName"></param>
        /// <returns></returns>
        public static Screen GetScreenByDeviceName(string deviceName)
        {
            if (!string.IsNullOrEmpty(deviceName))
            {
                foreach (Screen scn in Screen.AllScreens)
                {
                    // Both sides are compared after trimming at the first NUL, so names from
                    // GetAllScreenDevices match.
                    if (GetScreenDeviceName(scn) == deviceName)
                    {
                        return scn;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// 把传入坐标系下的坐标转换为多屏幕下的坐标系的坐标
        /// 即在第一个显示器的左上角为包含所有显示器区域的右上角建立坐标系,转换操作即为加上偏移量
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static Point AllScreenToClient(Point pt)
        {
            // Subtracts the union's top-left. With a union starting at (-1920,0), the desktop
            // point (-1920,100) becomes (0,100). ClientToAllScreen adds the offset back.
            Rectangle rect = GetAllScreenBounds();
            pt.Offset(-rect.Left, -rect.Top);
            return pt;
        }

        /// <summary>
        /// 把多屏幕的坐标转换为第一个显示器的坐标系的坐标
        /// 即就是在坐标系下的坐标减去偏移量
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static Point ClientToAllScreen(Point pt)
        {
            Rectangle rect = GetAllScreenBounds();
            pt.Offset(rect.Left, rect.Top);
            return pt;
        }

        public static Rectangle AllScreenToClient(Rectangle rect)
        {
            Rectangle allBounds = GetAllScreenBounds();
            rect.Offset(-allBounds.Left, -allBounds.Top);
            return rect;
        }

        public static Rectangle ClientToAllScreen(Rectangle rect)
        {
            Rectangle allBounds = GetAllScreenBounds();
            rect.Offset(allBounds.Left, allBounds.Top);
            return rect;
        }

        public static string GetScreenDeviceName(Screen screen)
        {
            if (screen != null)
            {
                string devName = screen.DeviceName;
                // Raw device names can carry a NUL and trailing characters, so the name is cut at
                // the first NUL. A name without one is returned whole.
                int index = devName.IndexOf('\0');
                return index < 0 || index >= devName.Length ? devName : devName.Substring(0, index);
            }

            return string.Empty;
        }

        /// <summary>
        /// 通过屏幕设备的名字获取其在全屏幕坐标系下的Rectangle
        /// </summary>
        /// <param name="screenDeviceName"></param>
        /// <returns></returns>
        public static Rectangle GetScreenBounds(string screenDeviceName)
        {
            if (string.IsNullOrEmpty(screenDeviceName))
            {
                return Screen.PrimaryScreen.Bounds;
            }

            foreach (Screen scn in Screen.AllScreens)
            {
                // StartsWith on the raw name lets a trimmed name from GetScreenDeviceName match
                // the untrimmed DeviceName.
                if (scn.DeviceName.StartsWith(screenDeviceName))
                {
                    return scn.Bounds;
                }
            }

            return Screen.PrimaryScreen.Bounds;
        }

        public static bool CheckScreenDeviceValid(string deviceName)
        {
            if (!string.IsNullOrEmpty(deviceName))
            {
                // This is an exact comparison with the raw DeviceName, so a trimmed name matches
                // only when the raw name had nothing to trim.
                return Screen.AllScreens.Any(scn => scn.DeviceName == deviceName);
            }

            return false;
        }

        /// <summary>
        /// 用传入的screen的设备名创建屏幕对象并截图
        /// </summary>
        /// <param name="screenDeviceName"></param>
        /// <returns></returns>
        public static BitmapSource GetThumbnail(string screenDeviceName)
        {
            try
            {
                // An unknown device name makes GetScreenByDeviceName return null. The resulting
                // exception is caught below and the method returns null.
                Rectangle rect = GetScreenByDeviceName(screenDeviceName).Bounds;
                using (Bitmap bmp = new Bitmap(rect.Width, rect.Height))
                {
                    using (Graphics gfx = Graphics.FromImage(bmp))
                    {
                        // Copies the monitor's pixels from desktop coordinates into the bitmap
                        // starting at its top-left corner.
                        gfx.CopyFromScreen(rect.Left, rect.Top, 0, 0, rect.Size);
                        using (MemoryStream ms = new MemoryStream())
                        {
                            bmp.Save(ms, ImageFormat.Bmp);
                            ms.Position = 0;
                            BitmapImage bi = new BitmapImage();
                            bi.BeginInit();
                            bi.StreamSource = ms;
                            // OnLoad decodes the image during EndInit, so the BitmapImage stays
                            // usable after the using blocks dispose the MemoryStream and bitmap.
                            bi.CacheOption = BitmapCacheOption.OnLoad;
                            // Only the decode height is set, so the decoder scales the width to
                            // keep the aspect ratio. A 1920x1080 screen gives a thumbnail about
                            // 267 pixels wide.
                            bi.DecodePixelHeight = 150;
                            bi.EndInit();
                            return bi;
                        }
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
