using System;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// The shared helpers (MD5, OpenFile, GetTimestamp, Base64...) with the program's web pages.
    /// </summary>
    public class Utils : V2.Utils
    {
        /// <summary>
        /// Opens a page of the product site (store, help, forum...) in the default browser.
        /// </summary>
        public static void OpenPurcheUrl(string url)
        {
            OpenFile(url);
        }
    }

    /// <summary>
    /// Protects strings kept in settings files, such as passwords.
    /// </summary>
    public static class CryptoString
    {
        public static string Enctrypt(string text)
        {
            return V2.Utils.EncryptString(text);
        }

        public static string Decrypt(string text)
        {
            return V2.Utils.DecryptString(text);
        }
    }

    public static class HardwareInfo
    {
        /// <summary>
        /// An id of this machine that stays the same between runs: 32 upper-case hex digits.
        /// </summary>
        public static string FingerPrint()
        {
            return V2.Utils.MD5(string.Join("|", Environment.MachineName, Environment.ProcessorCount,
                Environment.OSVersion, Environment.Is64BitOperatingSystem)).ToUpper();
        }
    }
}
