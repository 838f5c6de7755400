using System.IO;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Http;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native
{
    public delegate void SubmitUserBehaviorDataCompletedEventHandler(string status, string response);

    /// <summary>
    /// Sends the program's usage data ({"items": [...]}) to the product services.
    /// </summary>
    public static class SubmitUserBehaviorService
    {
        /// <summary>
        /// Raised after each submit with the HTTP status (0 when the server gave none) and reply.
        /// </summary>
        public static event SubmitUserBehaviorDataCompletedEventHandler OnSubmitUserBehaviorDataCompleted;

        /// <summary>
        /// Sends data in the background; an empty appId or deviceId is this host's (CommAppInfo).
        /// </summary>
        public static void SubmitUserBehaviorData(string data, string appId = "", string deviceId = "")
        {
            Submit(data, appId, deviceId);
        }

        /// <summary>
        /// Sends the content of dataFile and waits for the reply; a missing file sends nothing.
        /// </summary>
        public static void SubmitUserBehaviorData(string dataFile, bool deleteFile)
        {
            if (!File.Exists(dataFile))
            {
                return;
            }
            Submit(File.ReadAllText(dataFile), "", "").Wait();
            if (deleteFile)
            {
                V2.Utils.DeleteFile(dataFile);
            }
        }

        private static async Task Submit(string data, string appId, string deviceId)
        {
            string url = V2.Utils.CombineUrlWithQuery(Config.ServiceUrl + "behavior", new System.Collections.Specialized.NameValueCollection
            {
                { "app_id", string.IsNullOrEmpty(appId) ? CommNative.CommAppInfo.AppID.ToString() : appId },
                { "device_id", string.IsNullOrEmpty(deviceId) ? CommNative.CommAppInfo.GUID : deviceId },
            });
            using (HttpResult result = await HttpHelper.JsonPost(url, data).ConfigureAwait(false))
            {
                OnSubmitUserBehaviorDataCompleted?.Invoke(result.StatusCode.ToString(), result.Html);
            }
        }
    }
}
