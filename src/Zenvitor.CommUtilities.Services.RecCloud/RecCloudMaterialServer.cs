/*
 * Fetches a page of cloud materials, or the download details of one material, from the RecCloud
 * gateway. Each method builds a url from a static base and sends an authenticated GET with a
 * header made from the api token. A 200 body is deserialized into a Response. Other statuses
 * rethrow the result's exception: a WebException is wrapped with the method name, and anything
 * else is logged and becomes a null return.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class RecCloudMaterialServer
    {
        /// <summary>
        /// Both urls are fixed when the class is first used, from the gateway chosen then.
        /// </summary>
        internal static string MaterialUrl = "https://" + RecCloudServiceConfig.RecCloudUseEndPoint + "/bee-cut/materials";
        internal static string MaterialDownUrl = "https://" + RecCloudServiceConfig.RecCloudUseEndPoint + "/bee-cut/materials/download";

        /// <summary>
        /// typeId is accepted but not sent.
        /// </summary>
        internal async static Task<Response> GetCloudMaterial(string apiToken, int perPage, int page, string typeId = "")
        {
            // With page 2 and perPage 20 this gives MaterialUrl + "?page=2&per_page=20".
            var url = string.Format("{0}?page={1}&per_page={2}", MaterialUrl, page, perPage);
            try
            {
                // The using block disposes the HttpResult only after its Html has been read or its
                // exception rethrown.
                using (HttpResult result = await Http.HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        // A body that is not valid JSON makes JsonConvert throw, and the general
                        // catch below turns that into a null return.
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    else
                    {
                        // Logs only whether the token was empty, never the token itself.
                        LogHelper.Log.i("apitoken empty:" + string.IsNullOrEmpty(apiToken));
                        throw result.Exception;
                    }
                }
            }
            catch (WebException wex)
            {
                // The method name is the new message, and the original WebException stays
                // reachable as InnerException.
                throw new WebException("GetCloudMaterial", wex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                // Callers must treat null as a failure other than a web error.
                return null;
            }
        }

        internal async static Task<Response> GetCloudMaterialDownload(string apiToken, string uniqid)
        {
            // The material id is appended as a path segment without escaping, so an empty id
            // requests the bare download url plus a trailing slash.
            var url = MaterialDownUrl+"/" + uniqid;
            try
            {
                using (HttpResult result = await Http.HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("apitoken empty:" + string.IsNullOrEmpty(apiToken));
                        throw result.Exception;
                    }
                }
            }
            catch (WebException wex)
            {
                throw new WebException("GetCloudMaterialDownload", wex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
