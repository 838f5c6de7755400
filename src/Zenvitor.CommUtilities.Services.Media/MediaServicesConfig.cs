/*
 * Sets the shared service configuration at startup: the endpoint choice, the API key, app info,
 * and a route from LogHelper output to a caller-supplied log writer.
 */
using System;
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Media
{
    public class MediaServicesConfig : ServicesConfig
    {
        public static string Version = "20220921";

        public static Action<string, string> LogWrite;

        public static void InitConfig(string apiKey, bool isCnArea, AppInfo appInfo, Action<string, string> logWrite = null, bool isTest = false)

        {
            IsTest = isTest;

            if (appInfo == null)
                throw new Exception("appInfo can't be null!");

            AppInfo = appInfo;
            // A test setting wins over isCnArea.
            if (isTest)
                UseEndPoint = EndPointDev;
            else if (isCnArea)
                UseEndPoint = EndPointCn;
            else
                UseEndPoint = EndPoint;

            ApiKey = apiKey;

            if (logWrite != null)
            {
                LogWrite = logWrite;
            }

            // Each call subscribes one more forwarder. The lambda reads LogWrite only when a
            // message arrives, so a later call with a null writer keeps the earlier one.
            LogHelper.logWrite += (arg1, arg2) => { LogWrite?.Invoke(arg1, arg2); };
        }
    }
}
