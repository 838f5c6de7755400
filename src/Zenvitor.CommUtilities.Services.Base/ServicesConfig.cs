namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// services基础配置
    /// </summary>
    public abstract class ServicesConfig
    {
        /// <summary>
        /// ApiKey
        /// </summary>
        public static string ApiKey;

        /// <summary>
        /// GW地址
        /// </summary>
        protected static readonly string EndPointCn = "aw.service.example/tech/";

        /// <summary>
        /// GW地址
        /// </summary>
        protected static readonly string EndPoint = "gw.service.example/tech/";

        /// <summary>
        /// 开发Gw地址
        /// </summary>
        protected static readonly string EndPointDev = "devaw.service.example/tech/";

        /// <summary>
        /// 开发海外域名
        /// </summary>
        protected static readonly string EndPointDevOverside = "devgw.service.example/tech/";

        /// <summary>
        /// is test env
        /// </summary>
        public static bool IsTest = false;

        /// <summary>
        /// use gw url
        /// </summary>
        public static string UseEndPoint = "gw.service.example/tech/";

        /// <summary>
        /// AppInfo
        /// </summary>
        public static AppInfo AppInfo { get; set; }
    }

    /// <summary>
    /// Application identity held statically on ServicesConfig; null until assigned.
    /// </summary>
    public class AppInfo
    {
        public string AppId { get; set; }
        
        public string AppName { get; set; }
    }
}
