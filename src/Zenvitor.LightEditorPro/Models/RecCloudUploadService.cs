/*
 * Sets up the RecCloud library once and creates its uploader and account service objects. The
 * static constructor runs before any member is used: it creates the logger and then calls
 * InitConfig with the app id and name, the region flag, a logging callback and the endpoint
 * setting, so each factory below works under that setup. UpdateRecCloudUrl rewrites the shared
 * product links for a language.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud;
using log4net;
using System;

namespace Zenvitor.LightEditorPro.Models
{
    internal static class RecCloudUploadService
    {
        private static ILog log;

        static RecCloudUploadService() {
            log = LogManager.GetLogger(typeof(RecCloudUploadService));
            var appInfo = new AppInfo()
            {
                AppId = App.ProductInfo.Id.ToString(),
                AppName = App.ProductInfo.Name
            };
            // The callback joins its two strings with " : " and logs them at Info level.
            RecCloudServiceConfig.InitConfig(App.IsChineseRegion, appInfo, (arg1, arg2) => log.Info(arg1 + " : " + arg2), Config.IsUserConfigEndpoint);

        }

        public static void LogWriter(string arg1, string arg2) {
            log.Info(arg1 + ":" + arg2);
        }


        /// <summary>
        /// Each call builds a new uploader and nothing is cached; the same holds for the two
        /// factories below.
        /// </summary>
        public static RecCloudUploader CreateRecCloudUploader() {
            RecCloudUploader recCloudUploader = new RecCloudUploader(App.Version, App.CommonName);
            return recCloudUploader;
        }

        public static AccountService CreateRecCloundAccount() {
            AccountService accountService = new AccountService();
            return accountService;
        }

        public static RecCloudEditUploader CreateRecRecCloudEditUploader() {
            RecCloudEditUploader recCloudEditUploader = new RecCloudEditUploader(App.Version, App.ProductInfo.Identify);
            return recCloudEditUploader;
        }

        /// <summary>
        /// Every link except StoreUrl gets the product URL for the language, and StoreUrl gets the
        /// purchase URL.
        /// </summary>
        public static void UpdateRecCloudUrl(string language) {
            //url 
            CommNative.CommProductInfo.ProductUrl = RecCloudUrls.GetProductUrl(language, "", "");
            CommNative.CommProductInfo.HomeUrl = RecCloudUrls.GetProductUrl(language, "", "");
            CommNative.CommProductInfo.StoreUrl = RecCloudUrls.GetPurchaseUrl(language, "", "");
            CommNative.CommProductInfo.ForumUrl = RecCloudUrls.GetProductUrl(language, "", "");
            CommNative.CommProductInfo.FAQUrl = RecCloudUrls.GetProductUrl(language, "", "");
            CommNative.CommProductInfo.SupportUrl = RecCloudUrls.GetProductUrl(language, "", "");
        }

        /// <summary>
        /// regionCode is not read; the result is always App.IsChineseRegion.
        /// </summary>
        public static bool IsChineseRegion(string regionCode = "") {
            return App.IsChineseRegion;
        }


    }
}
