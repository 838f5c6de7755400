using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Windows;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// The editor's application state. As a library in the host's process (LightEditorMain.Init)
    /// IsDll is true and the host's Application is used; as its own app (AppExtension.RunApp) this
    /// Application runs and shows MainWindow.
    /// </summary>
    public partial class App : Application
    {
        private static Product productInfo;
        private static HashSet<string> pngSourcePaths;

        /// <summary>The folder of the editor's assembly: Lang, SubtitleStyle, PlayData and data live beside it.</summary>
        public static string RootDir { get; } = Path.GetDirectoryName(typeof(App).Assembly.Location);

        /// <summary>The user data folder of the program (settings, records, logs).</summary>
        public static string AppDataDir => Config.UserAppDataPath;

        /// <summary>Work files of the tools; created when read.</summary>
        public static string TempDir
        {
            get
            {
                var dir = Path.Combine(AppDataDir, "Temp");
                Directory.CreateDirectory(dir);
                return dir;
            }
        }

        /// <summary>Hosted in another program's process (through LightEditorMain) rather than run as its own app.</summary>
        public static bool IsDll { get; private set; }

        /// <summary>The WPS edition: the build type (AppType) names it.</summary>
        public static bool IsWPS => AppSettings.AppType.IndexOf("wps", StringComparison.OrdinalIgnoreCase) >= 0;

        public static bool IsDebugMode => Debugger.IsAttached;

        /// <summary>Whether an edit tool's export offers the choice of a local or a cloud target.</summary>
        public static bool ShowLuka { get; set; } = true;

        public static bool IsChineseRegion => Config.IsChineseRegion;

        public static string Version => typeof(App).Assembly.GetName().Version.ToString();

        public static string DisplayVersion => "V" + Version;

        public static Product ProductInfo
        {
            get
            {
                if (productInfo == null)
                    productInfo = ProductService.GetProductInfo((int)enumProductID.VEPNETLightEditorvPro, AppSettings.Language, AppSettings.AppType) ?? new Product();
                return productInfo;
            }
        }

        public static string Name => string.IsNullOrEmpty(ProductInfo.Name) ? "LightEditor" : ProductInfo.Name;

        public static string CommonName => ProductInfo.Identify;

        public static string Copyright => ProductInfo.CopyRight;

        /// <summary>Statistics tags of the tool in use (set when the tool changes).</summary>
        public static string Privilege { get; set; } = "";
        public static string CSource { get; set; } = "";
        public static string Position { get; set; } = "";

        /// <summary>The caller and action of the last command line (DealCommandLines).</summary>
        public static string Component { get; set; } = "";
        public static string Action { get; set; } = "";

        /// <summary>Account and language handed over by the host to RunApp.</summary>
        public static string UserInfo { get; set; } = "";
        public static string InitLanguage { get; set; } = "";

        public static bool Exiting { get; set; }

        /// <summary>Whether the native WPS user report went through.</summary>
        public static bool CheckNative { get; set; }

        /// <summary>The png resources of this assembly, as lowercase "resources/images/x.png".</summary>
        public static HashSet<string> PngSourcePaths
        {
            get
            {
                if (pngSourcePaths == null)
                {
                    var paths = new HashSet<string>();
                    var assembly = typeof(App).Assembly;
                    using (var stream = assembly.GetManifestResourceStream(assembly.GetName().Name + ".g.resources"))
                    {
                        if (stream != null)
                        {
                            using (var reader = new ResourceReader(stream))
                            {
                                foreach (DictionaryEntry entry in reader)
                                {
                                    var key = ((string)entry.Key).ToLowerInvariant();
                                    if (key.EndsWith(".png"))
                                        paths.Add(key);
                                }
                            }
                        }
                    }
                    pngSourcePaths = paths;
                }
                return pngSourcePaths;
            }
        }

        /// <summary>
        /// Set-up as a library in the host: settings, then language, the host's where it has one.
        /// IsDll is set first, since it picks the settings file.
        /// </summary>
        public static void Init()
        {
            IsDll = true;
            AppSettings.LoadConfig();
            if (!string.IsNullOrEmpty(Lang.CurrentLanguageName))
                AppSettings.Language = Lang.CurrentLanguageName;
            Localization.Localization.Instance.Initialize();
        }

        /// <summary>Start as its own app: settings, the host's language, then the main window.</summary>
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            IsDll = false;
            AppSettings.LoadConfig();
            if (!string.IsNullOrEmpty(InitLanguage))
                AppSettings.Language = InitLanguage;
            Localization.Localization.Instance.Initialize();
            var window = new MainWindow { DataContext = ViewModelLocator.Instance.Main };
            MainWindow = window;
            window.Show();
        }

        protected override void OnExit(ExitEventArgs e)
        {
            Exiting = true;
            AppSettings.SaveConfig();
            base.OnExit(e);
        }
    }
}
