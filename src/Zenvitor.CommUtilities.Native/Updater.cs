using System;
using System.Collections.Specialized;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Zenvitor.CommUtilities.Services.Http;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// Asks the product services for the latest version of the host ({"data": {"version", "url"}})
    /// and opens its download page.
    /// </summary>
    public static class Updater
    {
        public static void Check()
        {
            Check(false);
        }

        /// <summary>
        /// Opens the download page only when the latest version is newer than the running one.
        /// </summary>
        public static void CheckSilent()
        {
            Check(true);
        }

        private static async void Check(bool onlyIfNewer)
        {
            try
            {
                Version current = (Assembly.GetEntryAssembly() ?? typeof(Updater).Assembly).GetName().Version;
                string url = V2.Utils.CombineUrlWithQuery(Config.ServiceUrl + "update", new NameValueCollection
                {
                    { "app_id", CommNative.CommAppInfo.AppID.ToString() },
                    { "version", current.ToString() },
                });
                using (HttpResult result = await HttpHelper.Get(url))
                {
                    var data = JsonConvert.DeserializeObject<Http.Response>(result.Html ?? "")?.data as JObject;
                    string downloadUrl = (string)data?["url"];
                    if (!string.IsNullOrEmpty(downloadUrl)
                        && (!onlyIfNewer || Version.TryParse((string)data["version"], out Version latest) && latest > current))
                    {
                        Utils.OpenPurcheUrl(downloadUrl);
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
