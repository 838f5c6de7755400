/*
 * Sets up and tears down the converter library for a host application. Initialize starts file
 * logging, then the FFmpeg native layer, then logs build and runtime details. UnInitialize
 * reverses this: it clears host callbacks before stopping FFmpeg and shuts logging down last, so
 * every earlier step can still log. The other setters store host-supplied callbacks, the
 * settings-change handler, dialog types and the tool strip renderer in static state. Every public
 * method is marked Synchronized, which on this static class locks on the type, so those calls
 * never overlap.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Utilities;
using log4net;
using log4net.Appender;
using log4net.Layout;
using log4net.Repository.Hierarchy;
using log4net.Util;
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using Zenvitor.Media.FFMpeg;
using Zenvitor.VideoConverter.Resources;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Invoker;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter
{
    public static class Initialization
    {
        /// <summary>
        /// Objects disposed at shutdown; UnInitializeDisposables drains the bag until it is empty
        /// and skips null entries.
        /// </summary>
        private static readonly ConcurrentBag<IDisposable> Disposables = new ConcurrentBag<IDisposable>();
        private static readonly ILog AnotarLogger = LogManager.GetLogger("Zenvitor.Utils.VideoConverter.Initialization");

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize()
        {
            // Logging comes first so the FFmpeg start-up and the version line below can be written
            // to the log file.
            InitializeLog4Net();
            InitializeDisposables();

            CommonClass.InitFFMpegDll(true);

            var assembly = Assembly.GetExecutingAssembly();
            // The version shown is the file version attribute when present, otherwise the assembly
            // version; the last two fields print 64 or 32 for the process and the operating system
            // bitness.
            var assemblyFileVersionAttribute = assembly.GetAssemblyAttribute<AssemblyFileVersionAttribute>();
            AnotarLogger.InfoFormat(@"{0} @ {1} @ {2} ({3} @ {4})",
                assemblyFileVersionAttribute != null ? assemblyFileVersionAttribute.Version : assembly.GetName().Version.ToString(),
                Environment.Version,
                Environment.OSVersion,
                Environment.Is64BitProcess ? 64 : 32,
                Environment.Is64BitOperatingSystem ? 64 : 32);
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void UnInitialize()
        {
            // With no arguments this resets all four host callbacks to null, so CallbackService
            // returns false or default values during and after shutdown.
            SetCallbacks();
            CommonClass.FFMpegQuit();



            UnInitializeDisposables();

            AnotarLogger.Info(@"");
            // Shutting the repository down last closes the rolling file appender after the final
            // entries are written.
            UnInitializeLog4Net();
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetLanguage(string languageName = @"English")
        {
            Languages.SetLanguage(languageName);
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetCallbacks(Func<bool> getIsRegisteredCallback = null,
             Func<string, object> getAppCallback = null,
             Func<string, object> getAppSettingsCallback = null,
             Action<string, object> setAppSettingsCallback = null)
        {
            CallbackService.GetIsRegisteredCallback = getIsRegisteredCallback;
            CallbackService.GetAppCallback = getAppCallback;
            CallbackService.GetAppSettingsCallback = getAppSettingsCallback;
            CallbackService.SetAppSettingsCallback = setAppSettingsCallback;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetHandlers(Action<PropertyChangedEventHandler> appSettingsChangedHandler = null)
        {
            // Passes CallbackService.OnAppSettingsChanged to the host-supplied action through the
            // Raise extension, so the host can attach it and its settings changes reach
            // CallbackService.AppSettingsChanged.
            appSettingsChangedHandler.Raise(CallbackService.OnAppSettingsChanged);
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetMessageBox(Type type)
        {
            FormMessageBox.InstanceType = type;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetTrialReminder(Type type)
        {
            FormTrialReminder.InstanceType = type;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetRenderer(Type type)
        {
            // The type is instantiated through the CreateInstance extension; if the result is not
            // a ToolStripRenderer, the as cast yields null and null is assigned.
            ToolStripManager.Renderer = type.CreateInstance() as ToolStripRenderer;
        }

        #region log4net        
        /// <summary>
        /// Also the grabber's log set-up (Zenvitor.Utils.VideoGrabber.Initialization), under its
        /// own file name.
        /// </summary>
        internal static void InitializeLog4Net(string logFileName = @"Zenvitor.Utils.VideoConverter.dll.log")
        {
            var entryAssembly = Assembly.GetExecutingAssembly();

            var pattern1 = new PatternString
            {
                ConversionPattern = @"%date=====================================================================================================================================%newline",
            };
            // The header text is produced once here by Format, so every log file's header carries
            // the date of this set-up, not the time that file was started.
            pattern1.ActivateOptions();

            var pattern2 = new PatternString
            {
                ConversionPattern = @"%newline",
            };
            pattern2.ActivateOptions();


            var layout = new PatternLayout
            {
                Header = pattern1.Format(),
                Footer = pattern2.Format(),
                ConversionPattern = @"%date %-5level [%thread] %logger - %message%newline",
            };
            layout.ActivateOptions();

            // Once the file reaches 3 MB it becomes a numbered backup and at most three backups
            // are kept, while StaticLogFileName keeps the active file under one name; MinimalLock
            // opens the file only while writing.
            var appender = new RollingFileAppender
            {
                File = System.IO.Path.Combine(Config.UserAppLogDir, logFileName),
                Layout = layout,
                MaxSizeRollBackups = 3,
                MaximumFileSize = @"3MB",
                RollingStyle = RollingFileAppender.RollingMode.Size,
                StaticLogFileName = true,
                LockingModel = new FileAppender.MinimalLock(),
            };
            appender.ActivateOptions();

            var hierarchy = (Hierarchy)LogManager.GetRepository(entryAssembly);
            hierarchy.Root.AddAppender(appender);
            // Only Info and higher levels reach the file; Configured marks the repository as set
            // up in code.
            hierarchy.Root.Level = log4net.Core.Level.Info;
            hierarchy.Configured = true;
        }

        private static void UnInitializeLog4Net()
        {
            LogManager.ShutdownRepository(Assembly.GetExecutingAssembly());
        }
        #endregion log4net

        #region disposables
        private static void InitializeDisposables()
        {

        }

        private static void UnInitializeDisposables()
        {
            while (!Disposables.IsEmpty)
            {
                IDisposable disposable;
                if (Disposables.TryTake(out disposable) && disposable != null)
                {
                    disposable.Dispose();
                }
            }
        }
        #endregion disposables
    }
}
