/*
 * Holds the process-wide settings for the service calls. It selects production or test endpoints
 * and China or overseas endpoints, stores the app info and API key on the base ServicesConfig, and
 * wires logging to an external callback. InitConfig has to run before the service classes are
 * used, because their URLs and headers read these static values.
 */
using Zenvitor.CommUtilities.Services.Base;
using System;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// RecCloud特供配置
    /// </summary>
    public class RecCloudServiceConfig : ServicesConfig
    {
        public static readonly string Version = "20230801";
        /// <summary>
        /// Defaults to the overseas production gateway until InitConfig overwrites it; classes that
        /// copy it into static fields keep the value seen at their first use.
        /// </summary>
        public static string RecCloudUseEndPoint = "gw.apigateway.example/app/portal/v2";
        internal static readonly string RecCloudEndPointCn = "cn.apigateway.example/app/portal/v2";
        internal static readonly string RecCloudEndPoint = "gw.apigateway.example/app/portal/v2";
        internal static readonly string RecCloudEndPointDevCn = "dev-cn.apigateway.example/app/portal/v2";
        internal static readonly string RecCloudEndPointDevOverside = "dev-gw.apigateway.example/app/portal/v2";
        /// <summary>
        /// 使用外部日志记录结果时使用的
        /// </summary>
        public static Action<string, string> LogWrite;

        
        /// <summary>
        /// 是否选择的环境是国内环境
        /// </summary>
        internal static bool IsChineseRegion { get; private set; }

        /// <summary>
        /// 传统方式配置apikey
        /// </summary>
        /// <param name="apiKey"></param>
        /// <param name="isCnArea"></param>
        /// <param name="appInfo"></param>
        /// <param name="logWrite"></param>
        /// <param name="isTest"></param>
        /// <exception cref="Exception"></exception>
        public static void InitConfig(string apiKey,bool isCnArea, AppInfo appInfo, Action<string, string> logWrite=null,bool isTest=false)
        {
            // The key is stored before delegating, so it is set even if the other overload then
            // throws for a null appInfo.
            ServicesConfig.ApiKey =  apiKey;
            InitConfig(isCnArea, appInfo, logWrite, isTest);
        }

        /// <summary>
        /// 新配置方式
        /// </summary>
        /// <param name="isCnArea"></param>
        /// <param name="appInfo"></param>
        /// <param name="logWrite"></param>
        /// <param name="isTest"></param>
        /// <exception cref="Exception"></exception>
        public static void InitConfig(bool isCnArea, AppInfo appInfo, Action<string, string> logWrite = null, bool isTest = false)
        {
            // IsTest and IsChineseRegion are assigned before the null check, so a call that throws
            // still changes them.
            ServicesConfig.IsTest = isTest;
            IsChineseRegion = isCnArea;
            if(appInfo==null)
            {
                throw new Exception("appInfo can't be null!");
            }
            ServicesConfig.AppInfo = appInfo;
            // Each of the four test/production and China/overseas combinations sets the base
            // endpoint and RecCloudUseEndPoint together.
            if (isTest)
            {
                if (isCnArea)
                {
                    ServicesConfig.UseEndPoint = ServicesConfig.EndPointDev;
                    RecCloudUseEndPoint = RecCloudEndPointDevCn;
                }
                else
                {
                    ServicesConfig.UseEndPoint = EndPointDevOverside;
                    RecCloudUseEndPoint = RecCloudEndPointDevOverside;
                }
            }
            else
            {
                if (isCnArea)
                {
                    ServicesConfig.UseEndPoint = ServicesConfig.EndPointCn;
                    RecCloudUseEndPoint = RecCloudEndPointCn;
                }
                else
                {
                    ServicesConfig.UseEndPoint = ServicesConfig.EndPoint;
                    RecCloudUseEndPoint = RecCloudEndPoint;
                }
            }
            // A null logWrite keeps whatever callback was set before instead of clearing it.
            if(logWrite!=null)
            {
                LogWrite = logWrite;
            }

            // The lambda reads LogWrite at log time, so a later assignment takes effect without
            // rebinding. Each InitConfig call adds one more such handler to LogHelper.logWrite.
            LogHelper.logWrite += (s, s2) => { LogWrite?.Invoke(s, s2); };
            // Runs after IsChineseRegion is assigned; RecCloudUrls reads both the endpoints set
            // here and IsChineseRegion when building page links.
            RecCloudUrls.InitEndpoint(isTest, isCnArea);
            LogHelper.Log.e($"InitConfig: isCnArea:{isCnArea},isTest:{isTest}");
        }
    }
}
