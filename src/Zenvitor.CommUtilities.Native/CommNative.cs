using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Drawing;
using V2 = Zenvitor.CommUtilities.Base.V2;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// What the host tells the library: its window, icon, product pages and language.
    /// </summary>
    public static class CommNative
    {
        /// <summary>
        /// The owner of the library's windows.
        /// </summary>
        public static CommWindowInfo CommWindowInfo { get; } = new CommWindowInfo();

        /// <summary>
        /// The product's pages; shared, so a page set here is seen by every reader.
        /// </summary>
        public static CommProductInfo CommProductInfo { get; private set; } = new CommProductInfo();

        public static CommAppInfo CommAppInfo { get; } = new CommAppInfo();

        public static void UpdateWindowHandle(IntPtr handle)
        {
            CommWindowInfo.Handle = handle;
        }

        public static void UpdateWindowIcon(string iconPath)
        {
            AppResource.AppIcon = new Icon(iconPath);
        }

        /// <summary>
        /// Switches the library's texts to language (a LanguageName such as "English").
        /// </summary>
        public static void UpdateLanguage(string language, bool refresh)
        {
            Lang.CurrentLanguageName = language;
        }

        public static void UpdateProductInfo(CommProductInfo productInfo, string language, string reserved)
        {
            CommProductInfo = productInfo;
            UpdateLanguage(language, true);
        }

        /// <summary>
        /// Nothing is held open between calls, so there is nothing to release.
        /// </summary>
        public static void CommonLibDispose()
        {
        }
    }

    public class CommWindowInfo
    {
        public IntPtr Handle { get; set; }
    }

    public class CommAppInfo
    {
        /// <summary>
        /// The product id (enumProductID) of the host.
        /// </summary>
        public int AppID { get; set; }

        /// <summary>
        /// The id of this device, made from HardwareInfo.FingerPrint.
        /// </summary>
        public string GUID
        {
            get { return new Guid(HardwareInfo.FingerPrint().Substring(0, 32)).ToString(); }
        }
    }

    public class CommProductInfo : V2.Models.CommProductInfo
    {
        /// <summary>
        /// url with the account's uid and api_token added, so the page opens signed in; url as it
        /// is when either is empty.
        /// </summary>
        public static string GetUrlWithLoginInfo(string url, string uid, string apiToken)
        {
            if (string.IsNullOrEmpty(uid) || string.IsNullOrEmpty(apiToken))
            {
                return url;
            }
            return V2.Helpers.Utils.CombineUrlWithQuery(url, new NameValueCollection { { "uid", uid }, { "api_token", apiToken } });
        }
    }

    public static class AppResource
    {
        private static Icon appIcon;

        /// <summary>
        /// The icon of the library's windows: the one the host set, else the program's own.
        /// </summary>
        public static Icon AppIcon
        {
            get
            {
                if (appIcon == null)
                {
                    try
                    {
                        appIcon = Icon.ExtractAssociatedIcon(Process.GetCurrentProcess().MainModule.FileName);
                    }
                    catch (Exception)
                    {
                    }
                }
                return appIcon;
            }
            set { appIcon = value; }
        }
    }
}
