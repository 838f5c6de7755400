using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    /// The program: one instance per user session (mutex named by the assembly Guid), started by
    /// the start page with "StartPage,&lt;pid&gt;", by Windows with "/autoStart", by itself with
    /// "/restart" after a run-as-admin/general restart, or by a host through AppExtension.
    /// </summary>
    public partial class App : Application
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(App));

        // Build flavours; the default build is DormemexREC.
        public static bool IsWPS { get; set; }
        public static bool IsEvviria { get; set; }
        public static bool IsDrateVan { get; set; }
        public static bool IsVelreDex { get; set; }
        public static bool IsEaseUS { get; set; }
        public static bool IsEvritra { get; set; }
        public static bool IsCnVersion { get; set; }
        public static bool IsGameVersion { get; set; }
        public static bool ShowLuka { get; set; } = true;
        public static string IsWpsSrc { get; set; } = "";

        /// <summary>The game recording mode is on (AppSettings.IsRecordGame).</summary>
        public static bool IsGame { get; set; }
        public static bool Exiting { get; set; }
        public static bool WillDoExiting { get; set; }
        public static bool RunAsAdmin { get; set; }
        public static bool RunAsGeneral { get; set; }
        public static bool RunSelf { get; set; }
        public static bool IsRestart { get; private set; }
        public static bool StartedWithWindows { get; private set; }
        public static DateTime StartExeTime { get; } = Process.GetCurrentProcess().StartTime;
        public static bool IsDebugMode { get; } = Debugger.IsAttached;
        public static bool IsWow64 { get; set; }
        public static bool CheckNative { get; set; }
        public static bool IsUploadFinish { get; set; }

        /// <summary>Set by AppExtension before the App is made.</summary>
        public static string UserInfo { get; set; }
        public static string InitLanguage { get; set; }

        /// <summary>Window handles the SetDisplay32/64 helpers hide from capture.</summary>
        public static string arg32 { get; set; } = "";
        public static string arg64 { get; set; } = "";

        private static readonly Assembly assembly = typeof(App).Assembly;
        public static string Name { get; } = assembly.GetCustomAttribute<AssemblyTitleAttribute>().Title;
        public static string CommonName { get; } = assembly.GetCustomAttribute<AssemblyProductAttribute>().Product;
        public static string Company { get; } = assembly.GetCustomAttribute<AssemblyCompanyAttribute>().Company;
        public static string Copyright { get; } = assembly.GetCustomAttribute<AssemblyCopyrightAttribute>().Copyright;
        /// <summary>Major.minor.build.revision.</summary>
        public static string VersionEntirely { get; } = assembly.GetName().Version.ToString();
        public static string Version { get; } = assembly.GetName().Version.ToString(3);
        public static string ShortVersion { get; } = assembly.GetName().Version.ToString(3);

        /// <summary>The catalogue id of this program (023's CommProducts.json).</summary>
        private const int ProductID = 166;
        private static Product productInfo;
        public static Product ProductInfo => productInfo ?? (productInfo = GetProductInfo(ProductID, AppSettings.Language));

        public static Product GetProductInfo(int id, string lang)
        {
            return ProductService.GetProductInfo(id, lang, AppSettings.AppType);
        }

        private static HashSet<string> pngSourcePaths;
        /// <summary>The lowercase paths of the PNG images in this assembly's resources.</summary>
        public static HashSet<string> PngSourcePaths
        {
            get
            {
                if (pngSourcePaths == null)
                {
                    pngSourcePaths = new HashSet<string>();
                    using (var stream = assembly.GetManifestResourceStream(assembly.GetName().Name + ".g.resources"))
                    using (var reader = new ResourceReader(stream))
                    {
                        foreach (DictionaryEntry entry in reader)
                        {
                            var key = (string)entry.Key;
                            if (key.EndsWith(".png"))
                                pngSourcePaths.Add(key);
                        }
                    }
                }
                return pngSourcePaths;
            }
        }

        private Mutex mutex;

        public App()
        {
            var guid = ((GuidAttribute)Attribute.GetCustomAttribute(assembly, typeof(GuidAttribute))).Value;
            mutex = new Mutex(true, guid, out bool createdNew);
            if (!createdNew)
            {
                mutex.Dispose();
                mutex = null;
            }
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            InitLog();
            DispatcherUnhandledException += OnDispatcherUnhandledException;

            // A second instance shows the first one's window and ends.
            if (mutex == null)
            {
                var handle = AppSettings.GetMainWindowHandle();
                if (handle != 0)
                    Win32.SendArgs((IntPtr)handle, "SHOW_MAIN_WINDOW");
                Shutdown();
                return;
            }

            AppSettings.LoadConfig();
            ParseArguments(e.Args);
            Localization.Localization.Instance.Initialize();
            if (!string.IsNullOrEmpty(InitLanguage))
                Localization.Localization.Instance.ChangeLanguage(InitLanguage);

            // The update check and the feedback name this program by its catalogue id.
            CommNative.CommAppInfo.AppID = ProductID;

            if (ScreenRecorderPro3.MainWindow.StartPageProcessID == 0 && !StartedWithWindows && !IsRestart)
                ShowStartPage();

            // The recorder lists the audio devices that the main window's options read when they
            // are made; MainWindow starts it in the background instead when RecAsycInit is set.
            if (!AppSettings.RecAsycInit)
                RecordModel.InitRecorder();
            ScreenshotModel.Initialize();

            ShutdownMode = ShutdownMode.OnMainWindowClose;
            MainWindow = new MainWindow();
            MainWindow.Show();

            // Scheduled and follow recordings start through the main window's options.
            ScheduleTaskManager.Initialize();
            FollowRecordManager.Initialize();
        }

        protected override void OnExit(ExitEventArgs e)
        {
            base.OnExit(e);
            log.Info("Exit.");
            // A second instance started nothing and loaded no settings, so it ends and saves nothing.
            if (mutex != null)
            {
                FollowRecordManager.UnInitialize();
                ScheduleTaskManager.UnInitialize();
                ScreenshotModel.Uninitialize();
                // A clean exit (MainWindowViewModel.CheckBrokenFile), and what the dialogs and the
                // tray changed, are kept for the next start.
                AppSettings.IsRunning = false;
                AppSettings.SaveConfig();
                RecordModel.UninitRecorder();
                // The mutex goes first so that the restarted instance can take it.
                mutex.ReleaseMutex();
                mutex.Dispose();
                mutex = null;
            }
            try
            {
                if (RunAsAdmin)
                    ProgramRunHelper.RunAsAdmin(ArgumentHelper.RestartArgument);
                else if (RunAsGeneral)
                    ProgramRunHelper.RunAsGeneral(ArgumentHelper.RestartArgument);
                else if (RunSelf)
                    ProgramRunHelper.RunSelf(ArgumentHelper.RestartArgument);
            }
            catch (Exception ex)
            {
                log.Error("Restart failed: " + ex.Message);
            }
        }

        /// <summary>
        /// "StartPage,&lt;pid&gt;" from the start page, "/autoStart" from Windows, "/restart" from
        /// OnExit, and "parent=..&amp;lang=..&amp;args=&lt;base64 json&gt;" from a host program.
        /// </summary>
        public static void ParseArguments(string[] args)
        {
            var start = ArgumentHelper.ParseStartArguments(args);
            if (start.StartPageProcessID != 0)
                ScreenRecorderPro3.MainWindow.StartPageProcessID = start.StartPageProcessID;
            StartedWithWindows |= start.StartedWithWindows;
            IsRestart |= start.IsRestart;
            if (!string.IsNullOrEmpty(start.Language) && string.IsNullOrEmpty(InitLanguage))
                InitLanguage = start.Language;
        }

        private static void InitLog()
        {
            var layout = new PatternLayout("%date [%thread] %-5level %logger - %message%newline");
            layout.ActivateOptions();
            var appender = new RollingFileAppender
            {
                File = Path.Combine(AppSettings.UserAppDataPath, "log", "PriveVel.log"),
                AppendToFile = true,
                RollingStyle = RollingFileAppender.RollingMode.Size,
                MaxSizeRollBackups = 2,
                MaximumFileSize = "10MB",
                StaticLogFileName = true,
                Encoding = Encoding.UTF8,
                Layout = layout,
            };
            appender.ActivateOptions();
            BasicConfigurator.Configure(appender);
            log.InfoFormat("Start {0} {1}.", Name, VersionEntirely);
        }

        private void OnDispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            log.Error("Unhandled exception.", e.Exception);
            // MainWindow reports and deletes this file at the next start.
            if (e.Exception is OutOfMemoryException)
            {
                try { File.WriteAllText(AppSettings.OutOfMemorLogFile, e.Exception.ToString()); } catch { }
            }
        }

        /// <summary>
        /// The splash runs on its own thread until MainWindow closes it through its dispatcher.
        /// </summary>
        private static void ShowStartPage()
        {
            using (var shown = new ManualResetEventSlim())
            {
                var thread = new Thread(() =>
                {
                    var page = new StartPageView();
                    page.Closed += (s, a) => page.Dispatcher.InvokeShutdown();
                    ScreenRecorderPro3.MainWindow.StartPageWindow = page;
                    page.Show();
                    shown.Set();
                    Dispatcher.Run();
                });
                thread.SetApartmentState(ApartmentState.STA);
                thread.IsBackground = true;
                thread.Start();
                shown.Wait();
            }
        }

        public static void CheckUpdate(bool silent)
        {
            if (silent)
                Updater.CheckSilent();
            else
                Updater.Check();
        }

        /// <summary>Starts game capture the first time the game mode is switched on.</summary>
        public static void InitGameSetting()
        {
            if (IsGame && !UIRecOptions.IsInitGame)
            {
                UIRecOptions.Instance.InitGameRecordingEnabled = false;
                Rec.InitGame();
            }
        }

        /// <summary>A dialog's view model gets its window (DialogWindowStyle).</summary>
        private void DialogWindow_Loaded(object sender, RoutedEventArgs e)
        {
            ((sender as FrameworkElement)?.DataContext as ViewModels.DialogViewModel)?.SetBoundedWindowCommand.Execute(sender);
        }

        private void DialogWindow_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (System.Windows.Input.Mouse.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
                (sender as Window)?.DragMove();
        }

        /// <summary>Starts SetDisplay32.exe or SetDisplay64.exe with "0|1 hwnd...".</summary>
        public static void StartExe(int bits, string args)
        {
            try
            {
                Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, bits == 32 ? "SetDisplay32.exe" : "SetDisplay64.exe"), args);
            }
            catch (Exception ex)
            {
                log.Error("StartExe failed: " + ex.Message);
            }
        }
    }
}
