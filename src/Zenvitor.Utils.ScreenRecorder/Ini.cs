/*
 * Reads and writes typed settings in one INI file, whose path is held in IniFilePath and passed on
 * every call. Each Get overload fetches the raw text through CommUtilities.Utils.INI.GetINI, then
 * trims and/or parses it. It returns the caller's default when the text is empty or cannot be
 * parsed. Each Write overload turns its value into text and hands it to WriteINI. The Color
 * overloads store a color as its signed ARGB integer, so Write and Get round-trip the same value.
 */
using System;
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder
{
    internal class Ini
    {
        /// <summary>
        /// Shared by every Get and Write overload, so it must be set before the first read or
        /// write.
        /// </summary>
        public static string IniFilePath { get; set; }

        public static string Get(string section, string keyName, string defaultValue)
        {
            // Trimming means a value of only spaces counts as empty and yields the default; for
            // example, "  abc " comes back as "abc".
            string str = CommUtilities.Utils.INI.GetINI(section, keyName, defaultValue, IniFilePath).Trim();
            return string.IsNullOrEmpty(str) ? defaultValue : str;
        }

        public static int Get(string section, string keyName, int defaultValue)
        {
            int result = 0;

            // The default is passed in as text. Stored text such as "12px" fails TryParse, so the
            // method returns defaultValue rather than the 0 that TryParse leaves in result.
            bool pass = int.TryParse(CommUtilities.Utils.INI.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out result);

            return pass ? result : defaultValue;
        }

        /// <summary>
        /// Get value which type is float in ini file
        /// </summary>
        /// <param name="section">Section name, used for grouping configuration item</param>
        /// <param name="keyName">Configuration item name</param>
        /// <param name="defaultValue">Default value of specific configuration item</param>
        /// <returns></returns>
        public static float Get(string section, string keyName, float defaultValue)
        {
            float result = 0;

            // Both this parse and the float Write overload's ToString use the current culture, so
            // a value written by Write reads back as the same number under that culture.
            bool pass = float.TryParse(CommUtilities.Utils.INI.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out result);

            return pass ? result : defaultValue;
            
        }

        public static bool Get(string section, string keyName, bool defaultValue)
        {
            // Lower-casing lets "True", which is what bool.ToString writes, match "true". Any
            // other non-empty text, such as "yes" or "1", yields false rather than the default.
            string str = CommUtilities.Utils.INI.GetINI(section, keyName, defaultValue.ToString(), IniFilePath).ToLower().Trim();

            if (!string.IsNullOrEmpty(str))
                return str == "true";
            else
                return defaultValue;
        }

        public static Color Get(string section, string keyName, Color defaultValue)
        {
            // An empty default is passed here so that a missing value and an empty one both fall
            // through to defaultValue below, instead of reaching the integer parse.
            string str = CommUtilities.Utils.INI.GetINI(section, keyName, "", IniFilePath).Trim();
            if (string.IsNullOrEmpty(str))
            {
                return defaultValue;
            }
            int argb = 0;
            // The text must be the signed ARGB integer written by the Color Write overload; for
            // example, opaque red is stored as -65536.
            if (int.TryParse(str, out argb))
                return Color.FromArgb(argb);
            else
                return defaultValue;
        }


        public static void Write(string section, string keyName, string strValue)
        {
            CommUtilities.Utils.INI.WriteINI(section, keyName, strValue, Ini.IniFilePath);
        }

        public static void Write(string section, string keyName, bool boolValue)
        {
            CommUtilities.Utils.INI.WriteINI(section, keyName, boolValue.ToString(), Ini.IniFilePath);
        }

        public static void Write(string section, string keyName, int intValue)
        {
            CommUtilities.Utils.INI.WriteINI(section, keyName, intValue.ToString(), Ini.IniFilePath);
        }

        public static void Write(string section, string keyName, float floatValue)
        {
            CommUtilities.Utils.INI.WriteINI(section, keyName, floatValue.ToString(), Ini.IniFilePath);
        }

        public static void Write(string section, string keyName, Color colValue)
        {
            // ToArgb gives the same signed integer that the Color Get overload parses back with
            // Color.FromArgb.
            CommUtilities.Utils.INI.WriteINI(section, keyName, colValue.ToArgb().ToString(), Ini.IniFilePath);
        }
    }
}
