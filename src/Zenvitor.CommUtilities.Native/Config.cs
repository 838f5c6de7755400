using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// Folders and region of the running program. Each folder is created when it is read.
    /// </summary>
    public static class Config
    {
        /// <summary>
        /// The product services (feedback, usage data, updates, plug-ins), which the updater of
        /// Zenvitor.CommUtilities asks too.
        /// </summary>
        public const string ServiceUrl = "https://api.zenvitor.example/";

        private static string userAppDataPath;

        /// <summary>
        /// %AppData%\Zenvitor\&lt;product&gt;, the product being the AssemblyProduct of the entry
        /// program, or its file name when there is none. Settings and data files go here.
        /// </summary>
        public static string UserAppDataPath
        {
            get
            {
                if (userAppDataPath == null)
                {
                    string product = Assembly.GetEntryAssembly()?.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
                    if (string.IsNullOrEmpty(product))
                    {
                        product = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.FileName);
                    }
                    userAppDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor", product);
                }
                V2.Utils.CreateDirectory(userAppDataPath);
                return userAppDataPath;
            }
        }

        public static string UserAppDataDir
        {
            get { return UserAppDataPath; }
        }

        /// <summary>
        /// The "log" folder of UserAppDataPath, where the program's log files are written.
        /// </summary>
        public static string UserAppLogDir
        {
            get
            {
                string dir = Path.Combine(UserAppDataPath, "log");
                V2.Utils.CreateDirectory(dir);
                return dir;
            }
        }

        /// <summary>
        /// The system's region until the host sets it with RefreshRegion.
        /// </summary>
        public static bool IsChineseRegion { get; private set; } = RegionInfo.CurrentRegion.TwoLetterISORegionName == "CN";

        public static void RefreshRegion(bool isChineseRegion)
        {
            IsChineseRegion = isChineseRegion;
        }

        /// <summary>
        /// Whether the signed-in account holds the Pro (VIP) licence.
        /// </summary>
        public static bool IsPro
        {
            get { return Passport.Passport.Instance.IsActive; }
        }

        /// <summary>
        /// Set by the host when the user has configured the service endpoint (the test servers).
        /// </summary>
        public static bool IsUserConfigEndpoint { get; set; }
    }
}
