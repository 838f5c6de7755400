using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.ScreenshotLight.Drawing;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// What the host sets up: its name, pages, icon, the trial watermark and the callbacks that
    /// say whether the user is registered. Initialize starts the log and the language tables.
    /// </summary>
    public static class Initialization
    {
        public static string AppName { get; set; } = "";
        public static string AppIdentifyName { get; set; } = "";
        public static string AppHomePage { get; set; } = "";
        public static string ScreenCaptureProHomePage { get; set; } = "";
        public static Icon FormIcon { get; set; }
        public static string WatermarkText { get; set; } = "";
        public static Image WatermarkImage { get; set; }
        public static bool UseImageWatermark { get; set; }
        public static Func<bool> GetIfRegisteredCallback { get; set; }
        public static Func<string> GetRegisteredEmailCallback { get; set; }
        public static Func<ISelectRegionSettingWindow> CreateSelectRegionSettingWindowCallback { get; set; }

        /// <summary>
        /// The host's answer, or the account's activation when the host gave no callback. An
        /// unregistered user's outputs carry the watermark.
        /// </summary>
        internal static bool IsRegistered
        {
            get { return GetIfRegisteredCallback != null ? GetIfRegisteredCallback() : Zenvitor.CommUtilities.Native.Passport.Passport.Instance.IsActive; }
        }

        public static string GetRegisteredEmail()
        {
            return GetRegisteredEmailCallback != null ? GetRegisteredEmailCallback() : "";
        }

        public static void Initialize()
        {
            Logger.Start();
            LanguageProcessor.Initilize();
            string pictures = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
            FileDirectoryProcessor.IntializeDefaultOutputDirectory(string.IsNullOrEmpty(pictures) ? Path.GetTempPath() : pictures);
        }

        public static void UnInitialize()
        {
            ScreenPinForm.CloseAll();
            Logger.Stop();
        }
    }

    /// <summary>The program's name, as the host set it, for the forms' titles.</summary>
    internal static class App
    {
        public static string Name => Initialization.AppName;
    }

    /// <summary>The library's settings; the host sets the language and the auto-save folder and format.</summary>
    public static class AppConfig
    {
        public static string AppLanguage { get; set; } = "";
        public static int EditThinLineWidth { get; set; } = 2;
        public static int EditMiddleLineWidth { get; set; } = 4;
        public static int EditThickLineWidth { get; set; } = 6;
        public static Color EditSelectedColor { get; set; } = Color.Red;
        public static bool EditSmoothBlur { get; set; }
        public static string OutputAutoSaveDir { get; set; } = "";
        public static string OutputAutoSaveFormat { get; set; } = "png";
        public static int OutputJpegQuality { get; set; } = 80;
        /// <summary>The folder and format of the last "save as", used by the quick save.</summary>
        public static string OutputLastSaveDir { get; set; } = "";
        public static string OutputLastSaveFormat { get; set; } = "png";
    }

    /// <summary>
    /// The screenshot functions the host calls.
    /// </summary>
    public static class Screenshot
    {
        /// <summary>Sizes offered by the region setting window, e.g. "1280x720 (720P)".</summary>
        public static string[] PresetSize { get; set; } = new string[0];

        /// <summary>Told the path of every image saved.</summary>
        public static Action<string> OnScreenshotFileSavedCallback { get; set; }

        /// <summary>Asked to upload an image file.</summary>
        public static Action<string> OnScreenshotFileUploadCallback { get; set; }

        /// <summary>Freezes the screen, lets the user select and edit a region and output it.</summary>
        public static void DoScreenshot(int delayUnit)
        {
            CaptureWindowProcessor.Delay(delayUnit);
            using (CaptureSurface surface = CaptureHandler.CaptureFullScreen(false))
            {
                if (surface == null)
                {
                    return;
                }
                using (var form = new CaptureForm(surface, false))
                {
                    form.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Lets the user select a screen region (for recording) and returns it, or an empty
        /// rectangle when cancelled. The setting window (the host's, else the built-in one) shows
        /// and edits the region; evenValueOnly keeps its sizes even; minSize is the smallest side.
        /// </summary>
        public static Rectangle SelectRegion(bool showSettingWindow, bool evenValueOnly, int delayUnit, int minSize)
        {
            CaptureWindowProcessor.Delay(delayUnit);
            using (CaptureSurface surface = CaptureHandler.CaptureFullScreen(false))
            {
                if (surface == null)
                {
                    return Rectangle.Empty;
                }
                surface.MinSize = minSize;
                using (var form = new CaptureForm(surface, true))
                {
                    ISelectRegionSettingWindow settingWindow = null;
                    if (showSettingWindow)
                    {
                        settingWindow = Initialization.CreateSelectRegionSettingWindowCallback != null
                            ? Initialization.CreateSelectRegionSettingWindowCallback()
                            : new SelectRgionSettingForm();
                    }
                    if (settingWindow != null)
                    {
                        settingWindow.EvenValueOnly = evenValueOnly;
                        form.AttachSettingWindow(settingWindow);
                    }
                    bool ok = form.ShowDialog() == DialogResult.OK;
                    settingWindow?.Close();
                    return ok ? form.SelectedScreenRegion : Rectangle.Empty;
                }
            }
        }

        /// <summary>Lets the user pick a window; its handle, or zero.</summary>
        public static IntPtr SelectWidow(int delayUnit)
        {
            return CaptureWindowProcessor.SelectWindow(delayUnit);
        }

        public static Image CaptureRectangle(Rectangle rect)
        {
            return CaptureHandler.CaptureScreenRectangle(rect);
        }

        /// <summary>Stamps the trial watermark on the image when the user is not registered.</summary>
        public static void AddWatermark(Image image)
        {
            if (!Initialization.IsRegistered)
            {
                WaterMarkHelper.AddWaterMark(image);
            }
        }
    }

    internal static class CaptureHandler
    {
        public static CaptureSurface CaptureFullScreen(bool captureCursor)
        {
            return CaptureFullScreen(null, captureCursor);
        }

        /// <summary>
        /// The screen given, or with null the whole (virtual) screen, on a capture surface; null when
        /// it can't be read.
        /// </summary>
        public static CaptureSurface CaptureFullScreen(Screen screen, bool captureCursor)
        {
            Rectangle bounds = screen != null ? screen.Bounds : SystemInformation.VirtualScreen;
            Bitmap image = (Bitmap)CaptureScreenRectangle(bounds);
            if (image == null)
            {
                return null;
            }
            if (captureCursor && Cursor.Current != null)
            {
                using (Graphics graphics = Graphics.FromImage(image))
                {
                    Point pos = Cursor.Position;
                    Cursor.Current.Draw(graphics, new Rectangle(pos.X - bounds.X, pos.Y - bounds.Y, Cursor.Current.Size.Width, Cursor.Current.Size.Height));
                }
            }
            return new CaptureSurface(image);
        }

        public static Image CaptureScreenRectangle(Rectangle rect)
        {
            try
            {
                Bitmap image = new Bitmap(rect.Width, rect.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
                using (Graphics graphics = Graphics.FromImage(image))
                {
                    graphics.CopyFromScreen(rect.Location, Point.Empty, rect.Size);
                }
                return image;
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Failed to capture screen {0}, {1}.", rect, e.Message);
                return null;
            }
        }
    }

    /// <summary>
    /// A window on the desktop (Windows only: everything is read through user32).
    /// </summary>
    public class WindowDetails
    {
        [DllImport("user32.dll", EntryPoint = "GetDesktopWindow")]
        private static extern IntPtr GetDesktopWindowHandle();

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern int GetClassName(IntPtr hWnd, StringBuilder className, int maxCount);

        private string className;
        private string text;

        public WindowDetails(IntPtr handle)
        {
            Handle = handle;
        }

        public IntPtr Handle { get; private set; }

        public IntPtr ParentHandle { get; set; }

        public string ClassName
        {
            get
            {
                if (className == null)
                {
                    var sb = new StringBuilder(260);
                    GetClassName(Handle, sb, sb.Capacity);
                    className = sb.ToString();
                }
                return className;
            }
        }

        public string Text
        {
            get
            {
                if (text == null)
                {
                    var sb = new StringBuilder(260);
                    User32.GetWindowText(Handle, sb, sb.Capacity);
                    text = sb.ToString();
                }
                return text;
            }
            set { text = value; }
        }

        public Rectangle WindowRect
        {
            get
            {
                RECT rect = new RECT();
                User32.GetWindowRect(Handle, ref rect);
                return rect.ToRectangle();
            }
        }

        public Point Location
        {
            get { return WindowRect.Location; }
        }

        /// <summary>Whether the screen point (device pixels) is in the window.</summary>
        public bool Contains(double x, double y)
        {
            return WindowRect.Contains((int)x, (int)y);
        }

        /// <summary>
        /// The innermost visible child window under the point; where no child is under it, this
        /// window when orSelf, else null (also null when the point is not in this window).
        /// </summary>
        public WindowDetails FindChildUnderPoint(double x, double y, bool orSelf)
        {
            if (!Contains(x, y))
            {
                return null;
            }
            foreach (WindowDetails child in new WindowsEnumerator().GetWindows(this).Items)
            {
                if (child.Contains(x, y))
                {
                    return child.FindChildUnderPoint(x, y, true);
                }
            }
            return orSelf ? this : null;
        }

        public static WindowDetails GetDesktopWindow()
        {
            return new WindowDetails(GetDesktopWindowHandle());
        }

        /// <summary>The visible top-level windows, topmost first, at most maxCount; none off Windows (no user32).</summary>
        public static List<WindowDetails> GetCurrentWindowDetails(int maxCount)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return new List<WindowDetails>();
            }
            List<WindowDetails> windows = new WindowsEnumerator().GetWindows().Items;
            return windows.Count > maxCount ? windows.GetRange(0, maxCount) : windows;
        }

        /// <summary>Minimised windows and windows without an area are not offered.</summary>
        public static bool IsIgnoredWindow(WindowDetails window)
        {
            Rectangle rect = window.WindowRect;
            return User32.IsIconic(window.Handle) || rect.Width <= 0 || rect.Height <= 0;
        }

        public static bool IsIgnoredHandle(IntPtr handle)
        {
            return !User32.IsWindowVisible(handle);
        }
    }
}
