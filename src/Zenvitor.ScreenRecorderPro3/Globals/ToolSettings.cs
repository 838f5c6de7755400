/*
 * Keeps per-tool start times and purchase flags in memory and persists them to ToolConfig.ini in
 * the user app data folder. Each dictionary is stored in the Main section as pairs joined by ';',
 * with '-' between key and value, so {a: 1, b: 2} becomes "a-1;b-2". LoadConfig fills the
 * dictionaries from that text. SaveConfig writes only the start times, and SavePurchasedInfo only
 * the purchase flags.
 */
using Zenvitor.CommUtilities.Native;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public static class ToolSettings
    {
        public readonly static string UserAppDataPath = Config.UserAppDataPath;
        static readonly string FileConfig = System.IO.Path.Combine(UserAppDataPath, "ToolConfig.ini");
        public static Dictionary<string, string> ToolStartTime = new Dictionary<string, string>();
        public static Dictionary<string, bool> ToolPurchased = new Dictionary<string, bool>();

        /// <summary>
        /// Only the first time recorded for a key is kept and saved; later calls for that key are
        /// ignored.
        /// </summary>
        public static void SetStartTime(string key, string time)
        {
            if (!ToolStartTime.Keys.Contains(key))
            {
                ToolStartTime.Add(key, time);
                SaveConfig();
            }
        }
        public static string GetStartTime(string key)
        {
            if (ToolStartTime.Keys.Contains(key))
            {
                return ToolStartTime[key];
            }
            return "";
        }

        public static void LoadConfig()
        {
            Ini ini = new Ini(FileConfig);
            string[] StartTime = ini.Get("Main", "ToolStartTime", "").Split(';');
            StartTime.ToList().ForEach(o =>
            {
                // Entries that do not split into exactly two parts are skipped, including the
                // empty string from an empty value and any key or value containing '-'. Add throws
                // on a key already present, so a duplicate key or a second LoadConfig call ends
                // the load with an exception.
                var kv = o.Split('-').ToList();
                if (kv.Count == 2)
                    ToolStartTime.Add(kv[0], kv[1]);
            });
            try
            {
                string[] ToolPurchasedArray = ini.Get("Main", "ToolPurchased", "").Split(';');
                ToolPurchasedArray.ToList().ForEach(o =>
                {
                    var kv = o.Split('-').ToList();
                    if (kv.Count == 2)
                        ToolPurchased.Add(kv[0], Convert.ToBoolean(kv[1]));
                });
            }
            catch (Exception e) { }
        }

        public static void SaveConfig()
        {
            Ini ini = new Ini(FileConfig);
            string times = string.Join(";", ToolStartTime.Select(o => $"{o.Key}-{o.Value}").ToList());
            ini.Write("Main", "ToolStartTime", times);
        }

        public static void SavePurchasedInfo()
        {
            Ini ini = new Ini(FileConfig);
            string ToolPurchasedStr = string.Join(";", ToolPurchased.Select(o => $"{o.Key}-{o.Value}").ToList());
            ini.Write("Main", "ToolPurchased", ToolPurchasedStr);
        }

    }
}
