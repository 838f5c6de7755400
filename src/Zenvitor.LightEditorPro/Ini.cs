/*
 * Reads and writes typed values in an INI file through the kernel32 private-profile functions. The
 * typed Get and Write overloads go through the nested InnerIni helper, which calls the Unicode
 * string entry points and converts values to and from text: booleans as their text, colors as the
 * decimal ARGB integer. ReadString and WriteString call the byte-array entry points instead,
 * encoding section, key and value with a named encoding, UTF-8 by default. When the file does not
 * exist, InnerIni returns an empty string, and each typed Get then returns its default.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Zenvitor.LightEditorPro
{
    class Ini
    {
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString", CharSet = CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string lpApplicationName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", CharSet = CharSet.Unicode)]
        private static extern int WritePrivateProfileString(string lpApplicationName, string lpKeyName, string lpString, string lpFileName);
        /// <summary>
        /// These overloads pass the caller's already-encoded bytes, produced by getBytes, straight
        /// to the API.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        public static extern bool WritePrivateProfileString(byte[] section, byte[] key, byte[] val, string filePath);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        public static extern int GetPrivateProfileString(byte[] section, byte[] key, byte[] def, byte[] retVal, int size, string filePath);

        public string IniFilePath { get; private set; }

        public Ini(string iniFilePath)
        {
            IniFilePath = iniFilePath;
        }

        public string Get(string section, string keyName, string defaultValue)
        {
            // Whitespace around the value is trimmed, so a whitespace-only value also yields
            // defaultValue.
            var result = InnerIni.GetINI(section, keyName, defaultValue, IniFilePath).Trim();
            return string.IsNullOrEmpty(result) ? defaultValue : result;
        }

        public int Get(string section, string keyName, int defaultValue)
        {
            // The default is passed to the API as text, so a missing key parses back to
            // defaultValue; a present but non-numeric value also ends in defaultValue.
            if (int.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out int result))
            {
                return result;
            }

            return defaultValue;
        }

        public float Get(string section, string keyName, float defaultValue)
        {
            if (float.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out float result))
            {
                return result;
            }

            return defaultValue;
        }

        public bool Get(string section, string keyName, bool defaultValue)
        {
            // Only the text "true", in any letter case and after trimming, gives true; any other
            // non-empty value, such as "1" or "yes", gives false.
            var result = InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath).ToLower().Trim();
            return string.IsNullOrEmpty(result) ? defaultValue : result == "true";
        }

        public Color Get(string section, string keyName, Color defaultValue)
        {
            // An empty default lets a missing key be told apart and answered with defaultValue
            // itself.
            var result = InnerIni.GetINI(section, keyName, "", IniFilePath).Trim();
            if (string.IsNullOrEmpty(result))
            {
                return defaultValue;
            }

            // The value is the signed ARGB integer written by the Color Write overload; for
            // example, -16777216 reads back as opaque black (0xFF000000).
            if (int.TryParse(result, out int value))
            {
                return Color.FromArgb(value);
            }

            return defaultValue;
        }

        public void Write(string section, string keyName, string strValue)
        {
            InnerIni.WriteINI(section, keyName, strValue, IniFilePath);
        }
        public void Write(string section, string keyName, bool boolValue)
        {
            InnerIni.WriteINI(section, keyName, boolValue.ToString(), IniFilePath);
        }
        public void Write(string section, string keyName, int intValue)
        {
            InnerIni.WriteINI(section, keyName, intValue.ToString(), IniFilePath);
        }
        public void Write(string section, string keyName, float floatValue)
        {
            InnerIni.WriteINI(section, keyName, floatValue.ToString(), IniFilePath);
        }
        public void Write(string section, string keyName, Color colValue)
        {
            InnerIni.WriteINI(section, keyName, colValue.ToArgb().ToString(), IniFilePath);
        }

        public byte[] getBytes(string s, string encodingName)
        {
            // A null string stays null instead of being encoded.
            return s == null ? null : Encoding.GetEncoding(encodingName).GetBytes(s);
        }

        public string ReadString(string section, string key, string def, string encodingName = "utf-8", int size = 1024)
        {
            byte[] retVal = new byte[size];
            // len is the count the API copied into retVal, so only that many bytes are decoded and
            // the rest of the buffer is ignored.
            var len = GetPrivateProfileString(getBytes(section, encodingName), getBytes(key, encodingName), getBytes(def, encodingName), retVal, size, IniFilePath);
            return Encoding.GetEncoding(encodingName).GetString(retVal, 0, len).Trim();
        }

        public bool WriteString(string section, string key, string value, string encodingName = "utf-8")
        {
            return WritePrivateProfileString(getBytes(section, encodingName), getBytes(key, encodingName), getBytes(value, encodingName), IniFilePath);
        }

        /// <summary>
        /// Holds the string-based wrappers that all typed Get and Write overloads go through.
        /// </summary>
        private class InnerIni
        {

            /// <summary>读INI文件</summary>
            public static string GetINI(string Section, string Key, string Value, string FileName)
            {

                // A missing file, or any exception during the read, yields an empty string without
                // a value from the file.
                if (File.Exists(FileName))
                {
                    try
                    {
                        StringBuilder stringBuilder = null;
                        int length = 0;
                        // The buffer starts at 2048 and doubles while the returned length reaches
                        // capacity minus one, the length the API reports for a cut-off value; e.g.
                        // a 3000-character value is cut at 2048 and then fits at 4096.
                        int capacity = 1024;
                        do
                        {
                            capacity *= 2;
                            stringBuilder = new StringBuilder(capacity);
                            length = Convert.ToInt32(GetPrivateProfileString(Section, Key, Value, stringBuilder, Convert.ToInt32(stringBuilder.Capacity), FileName));
                        }
                        while (length >= stringBuilder.Capacity - 1);

                        return stringBuilder.ToString();
                    }
                    catch
                    {
                        return "";
                    }
                }
                return "";
            }

            /// <summary>写INI文件</summary>
            public static long WriteINI(string Section, string Key, string Value, string FileName)
            {
                try
                {
                    // The API's int result is widened to long; -1 is returned only when the call
                    // throws.
                    int result = WritePrivateProfileString(Section, Key, Value, FileName);
                    return Convert.ToInt64(result);
                }
                catch
                {
                    return -1L;
                }
            }

        }
    }
}
