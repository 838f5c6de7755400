using log4net;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Makes the cloud service's uploaders and account service for this program; the service is
    /// set up once, with the program's id and name, before the first one is made.
    /// </summary>
    internal static class RecCloudUploadService
    {
        private static ILog log = LogManager.GetLogger(typeof(RecCloudUploadService));

        static RecCloudUploadService()
        {
            var appInfo = new AppInfo()
            {
                AppId = App.ProductInfo.Id.ToString(),
                AppName = App.ProductInfo.Name
            };
            RecCloudServiceConfig.InitConfig(Config.IsChineseRegion, appInfo, (arg1, arg2) => log.Info(arg1 + " : " + arg2), Config.IsUserConfigEndpoint);
        }

        public static RecCloudUploader CreateRecCloudUploader()
        {
            return new RecCloudUploader(App.Version, App.CommonName);
        }

        public static AccountService CreateRecCloundAccount()
        {
            return new AccountService();
        }

        public static RecCloudEditUploader CreateRecRecCloudEditUploader()
        {
            return new RecCloudEditUploader(App.Version, App.ProductInfo.Identify);
        }
    }
}
