using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using log4net;
using log4net.Appender;
using log4net.Layout;
using log4net.Repository.Hierarchy;
using Zenvitor.CommUtilities.Native;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// The library's log, written to Zenvitor.Utils.Screenshot.dll.log in the program's log folder
    /// (the file the program attaches to feedback) once Initialization has started it.
    /// </summary>
    internal static class Logger
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Logger).Assembly, "Zenvitor.Utils.ScreenshotLight");

        public const string LogFileName = "Zenvitor.Utils.Screenshot.dll.log";

        public static void Start()
        {
            var layout = new PatternLayout { ConversionPattern = "%date %-5level [%thread] %logger - %message%newline" };
            layout.ActivateOptions();
            var appender = new RollingFileAppender
            {
                File = Path.Combine(Config.UserAppLogDir, LogFileName),
                Layout = layout,
                MaxSizeRollBackups = 3,
                MaximumFileSize = "3MB",
                RollingStyle = RollingFileAppender.RollingMode.Size,
                StaticLogFileName = true,
                LockingModel = new FileAppender.MinimalLock(),
            };
            appender.ActivateOptions();
            var hierarchy = (Hierarchy)LogManager.GetRepository(typeof(Logger).Assembly);
            hierarchy.Root.AddAppender(appender);
            hierarchy.Root.Level = log4net.Core.Level.Info;
            hierarchy.Configured = true;
        }

        public static void Stop()
        {
            LogManager.ShutdownRepository(typeof(Logger).Assembly);
        }

        public static void Error(string message) { log.Error(message); }
        public static void ErrorFormat(string format, params object[] args) { log.ErrorFormat(format, args); }
        public static void Info(string message) { log.Info(message); }
        public static void InfoFormat(string format, params object[] args) { log.InfoFormat(format, args); }
        public static void Warn(string message) { log.Warn(message); }
        public static void WarnFormat(string format, params object[] args) { log.WarnFormat(format, args); }
    }

    /// <summary>The library's fonts, sized for the screen's DPI.</summary>
    internal static class Fonts
    {
        public static readonly Font Font11 = new Font(SystemFonts.CaptionFont.FontFamily, 11f, GraphicsUnit.Pixel);
        public static readonly Font Font12 = new Font(SystemFonts.CaptionFont.FontFamily, 12f, GraphicsUnit.Pixel);
        public static readonly Font Font14 = new Font(SystemFonts.CaptionFont.FontFamily, 14f, GraphicsUnit.Pixel);
        public static readonly Font Font24 = new Font(SystemFonts.CaptionFont.FontFamily, 24f, GraphicsUnit.Pixel);
        public static readonly Font FixedFont12 = new Font(FontFamily.GenericMonospace, 12f, GraphicsUnit.Pixel);
    }

    internal static class StrFormat
    {
        public static readonly StringFormat BothCentered = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
        public static readonly StringFormat VCenteredHNear = new StringFormat { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Center };
    }

    /// <summary>The resource table that fits the screen's DPI, chosen once.</summary>
    internal static class ResMgr
    {
        public static readonly IResourceTable Table = DpiProcessor.Scaled ? new LargeResourceTable() : new NormalResourceTable();
    }

    /// <summary>How FileNameProcessor names a new file.</summary>
    internal enum FileNameRule { Simple, Number, Datetime, Pattern }

    /// <summary>
    /// Where the magnifier is heading; ChangeDestination sets the new goal.
    /// </summary>
    public class RectangleAnimator
    {
        public RectangleAnimator(Rectangle final)
        {
            Final = final;
        }

        public Rectangle Final { get; private set; }

        public void ChangeDestination(Rectangle destination)
        {
            Final = destination;
        }
    }
}

namespace Zenvitor.Utils.ScreenshotLight.BaseForms
{
    /// <summary>Which corners of a form are rounded.</summary>
    public enum RoundStyle { None, All, Left, Right, Top, Bottom, BottomLeft, BottomRight }
}
