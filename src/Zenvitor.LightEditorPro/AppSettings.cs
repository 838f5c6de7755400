/*
 * Holds the editor's user settings in static properties and moves them to and from an INI file in
 * the user app-data folder. The static constructor picks the file name once. LoadConfig fills the
 * properties from the Main and Guide sections, using a default for each missing key, and
 * SaveConfig writes a subset back, so LoadConfig needs to run before the settings are read. A few
 * keys have small readers and writers of their own that reopen the file for one value. Language
 * and ExportType raise the static PropertyChanged event through SetValue, while the other
 * properties change silently.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using Zenvitor.CommUtilities.Services.Http;
using static Zenvitor.CommUtilities.Utils;
using Zenvitor.LightEditorPro;
using Zenvitor.LightEditorPro.Controls;

namespace Zenvitor.LightEditorPro
{
    internal static class AppSettings
    {
        public static readonly string UserAppDataPath = CommUtilities.Native.Config.UserAppDataPath;
        public static readonly string UserAppDataDir = CommUtilities.Native.Config.UserAppDataDir;

        public static readonly string CloudPath =
            string.Concat(CommUtilities.Native.Config.UserAppDataPath, "\\CloudData");
        
        public static string AppType { get; set; } = ""; 
        private static string FileConfig;
        public static int MainWindowHandle { get; private set; } = 0;
        public static bool IsMandCnRegion { get; set; } = false;
        public static bool UseTestEndPoint { get; private set; } = false;
        /// <summary>
        /// Runs before any member is first used, so FileConfig is set before LoadConfig or any
        /// other file helper opens the file. When App.IsDll is true, settings go to
        /// EditorConfig.ini, otherwise to Config.ini, so the two modes keep separate settings.
        /// </summary>
        static AppSettings()
        {
            if (App.IsDll)
            {
                FileConfig = Path.Combine(UserAppDataPath, "EditorConfig.ini");
            }
            else
            {
                FileConfig = Path.Combine(UserAppDataPath, "Config.ini");
            }
        }
        private static string language = "English";
        public static string Language
        {
            get { return language; }
            set { SetValue(ref language, value); }
        }
        public static bool ShowMultiplayerTimbreGuide { get; set; } = true;
        public static bool ShowTranslateGuide { get; set; } = true;
        public static bool IsTranslateDelChecked { get; set; } = false;
        public static bool NotVipChatTip { get; set; } = true;
        public static string TranslateTargetLang { get; set; } = "en";
        public static string TranslateVoiceName { get; set; } = "";
        public static bool IsChatVideoDelChecked { get; set; } = false;

        public static bool IsSpeechToTextDelChecked { get; set; } = false;

        public static bool IsContentDelChecked { get; set; } = false;

        public static double PlayInterval { get; set; } = 90;
        
        private static bool exportType = true;

        public static bool ExportType
        {
            get => exportType;
            set => SetValue(ref exportType, value);
        }

        public static string H264Profile { get; set; } = "High";

        public static string ExportSaveDir { get; set; }

        public static bool UseSelectDir { get; set; } = false;
        public static bool ExportSettingsFirst { get; set; } = false;

        public static void LoadConfig()
        {
            var ini = new Ini(FileConfig);
            Language = ini.Get("Main", "Language", "English");
            H264Profile = ini.Get("Main", "H264Profile", "High");
            // ExportSaveDir is read only outside DLL mode, and in DLL mode it keeps its current
            // value. SaveConfig still writes it in both modes.
            if (!App.IsDll)
            {
                ExportSaveDir = ini.Get("Main", "ExportSaveDir", "");
            }

            UseSelectDir = ini.Get("Main", "UseSelectDir", false);
            UseTestEndPoint = ini.Get("Main", "UseTestEndPoint", false);
            IsTranslateDelChecked = ini.Get("Main", "IsTranslateDelChecked", false);
            IsSpeechToTextDelChecked = ini.Get("Main", "IsSpeechToTextDelChecked", false);
            IsContentDelChecked = ini.Get("Main", "IsContentDelChecked", false);
            NotVipChatTip = ini.Get("Main", "NotVipChatTip", true);
            IsChatVideoDelChecked = ini.Get("Main", "IsChatVideoDelChecked", false);


            TranslateTargetLang = ini.Get("Main", "TranslateTargetLang", "en");
            TranslateVoiceName = ini.Get("Main", "TranslateVoiceName", "");

            ExportType = ini.Get("Main", "ExportType", true);
            AppType = ini.Get("Main", "AppType", "");
            ExportSettingsFirst = ini.Get("Main", "ExportSettingsFirst", true);
            MainWindowHandle = ini.Get("Main", "MainWindowHandle", 0);
            IsMandCnRegion = ini.Get("Main", "IsMandCnRegion", false);

            ShowMultiplayerTimbreGuide = ini.Get("Guide", "ShowMultiplayerTimbreGuide", true);
            ShowTranslateGuide = ini.Get("Guide", "ShowTranslateGuide", true);

            var colorStr = ini.Get("Main", "RecentColorsStr", "");
            if (!string.IsNullOrWhiteSpace(colorStr))
            {
                // Blank entries are dropped, and each remaining entry is parsed on its own, so one
                // that fails to parse is skipped without losing the rest. For example "#FF0000,
                // ,#00FF00" yields two ColorItems. Items are appended to RecentColors, which is
                // not cleared first.
                colorStr.Split(',').ToList().Where(o => !string.IsNullOrWhiteSpace(o)).ToList().ForEach(item =>
                {
                    try
                    {
                        var color = System.Drawing.ColorTranslator.FromHtml(item).ToMediaColor();
                        RecentColors.Add(new ColorItem(color, item));
                    }
                    catch (Exception e)
                    {
                    }
                });
            }

            // The raw string is kept as read, including entries that failed to parse, so
            // SaveConfig writes it back unchanged unless SetRecentColorsStr has rebuilt it.
            RecentColorsStr = colorStr;
        }
        
        public static void LoadUseTestEndPoint()
        {
            var ini = new Ini(FileConfig);
            UseTestEndPoint = ini.Get("Main", "UseTestEndPoint", false);
        }

        /// <summary>
        /// UseTestEndPoint, AppType, MainWindowHandle and IsMandCnRegion are not written here; the
        /// last two are saved by SaveMainWindowHandle.
        /// </summary>
        public static void SaveConfig()
        {
            var ini = new Ini(FileConfig);
            ini.Write("Main", "Language", Language);
            ini.Write("Main", "H264Profile", H264Profile);
            ini.Write("Main", "ExportSaveDir", ExportSaveDir);
            ini.Write("Main", "UseSelectDir", UseSelectDir);
            ini.Write("Main", "ExportType", ExportType);
            ini.Write("Main", "ExportSettingsFirst", ExportSettingsFirst);

            ini.Write("Main", "RecentColorsStr", RecentColorsStr);
            ini.Write("Guide", "ShowMultiplayerTimbreGuide", ShowMultiplayerTimbreGuide);
            ini.Write("Guide", "ShowTranslateGuide", ShowTranslateGuide);

            ini.Write("Main", "IsTranslateDelChecked", IsTranslateDelChecked);
            ini.Write("Main", "IsSpeechToTextDelChecked", IsSpeechToTextDelChecked);
            ini.Write("Main", "IsContentDelChecked", IsContentDelChecked);

            ini.Write("Main", "NotVipChatTip", NotVipChatTip);

            ini.Write("Main", "TranslateTargetLang", TranslateTargetLang);
            ini.Write("Main", "TranslateVoiceName", TranslateVoiceName);
            ini.Write("Main", "IsChatVideoDelChecked", IsChatVideoDelChecked);
        }

        /// <summary>
        /// Reads the file on every call instead of returning the cached property, so it sees a
        /// handle saved after LoadConfig ran. It also refreshes MainWindowHandle.
        /// </summary>
        public static int GetMainWindowHandle()
        {
            var ini = new Ini(FileConfig);
            MainWindowHandle = ini.Get("Main", "MainWindowHandle", 0);
            return MainWindowHandle;
        }

        public static void SaveMainWindowHandle(IntPtr handle)
        {
            var ini = new Ini(FileConfig);
            ini.Write("Main", "MainWindowHandle", (int) handle);
            ini.Write("Main", "IsMandCnRegion", IsMandCnRegion);
        }

        public static List<ColorItem> RecentColors = new List<ColorItem>();

        public static string RecentColorsStr { get; set; }

        /// <summary>
        /// Extension method that rebuilds RecentColorsStr from the given list as comma-separated
        /// HTML color codes, the format LoadConfig parses. It changes neither RecentColors nor the
        /// file; SaveConfig must run to persist it.
        /// </summary>
        public static void SetRecentColorsStr(this List<ColorItem> recentColors)
        {
            string str = String.Join(",",
                recentColors.Select(o => System.Drawing.ColorTranslator.ToHtml(o.Color.Value.ToDrawingColor())));
            RecentColorsStr = str;
        }
        
        /// <summary>
        /// Returns an existing directory unchanged. An empty string, null or a missing path falls
        /// back to a Download folder under App.TempDir, which is created if absent.
        /// </summary>
        public static string ToDownloadDir(this string dir)
        {
            if (dir == "" || !Directory.Exists(dir))
            {
                dir = Path.Combine(App.TempDir, "Download");
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
            }

            return dir;
        }

        /// <summary>
        /// Raised with a null sender because the class is static. It starts with an empty delegate,
        /// so SetValue can invoke it without a null check.
        /// </summary>
        public static event PropertyChangedEventHandler PropertyChanged = delegate { };

        public static readonly bool IsCallSystemPlayer = true;

        /// <summary>
        /// CallerMemberName supplies the calling property's name, so setting ExportType raises
        /// PropertyChanged("ExportType"). Assigning the value the field already holds raises
        /// nothing.
        /// </summary>
        private static void SetValue<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (!Equals(field, value))
            {
                field = value;
                PropertyChanged(null, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Returns the input if it is an existing directory, or else its Base64-decoded text if
        /// that is an existing directory. Empty input, any other input or an exception during
        /// decoding gives null.
        /// </summary>
        private static string DecodeDirString(string str)
        {
            try
            {
                if (!string.IsNullOrEmpty(str))
                {
                    if (Directory.Exists(str))
                    {
                        return str;
                    }
                    else
                    {
                        string str2 = Base64.Decode(str, false);
                        return Directory.Exists(str2) ? str2 : null;
                    }
                }
            }
            catch
            {
            }

            return null;
        }
    }
}
