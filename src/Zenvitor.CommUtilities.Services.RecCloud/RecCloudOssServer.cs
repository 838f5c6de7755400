/*
 * Static helpers that send JSON POST requests with the service header: one asks for OSS upload
 * authorization, and one looks up stored resources. Both parse a 200 reply into a Response. A
 * network failure is rethrown as a WebException named after the method, and any other failure is
 * logged and returns null. Callers therefore have to handle a null result as well as a
 * WebException.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;
using LogHelper = Zenvitor.CommUtilities.Services.Base.LogHelper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class RecCloudOssServer
    {
        /// <summary>
        /// These URLs are built once, when the class is first used, from the configured endpoint. A
        /// later change to RecCloudUseEndPoint does not affect them.
        /// </summary>
        internal static string OssUrl = $"https://{RecCloudServiceConfig.RecCloudUseEndPoint}/authorizations/oss";
        internal static string StorageUrl = $"https://{RecCloudServiceConfig.RecCloudUseEndPoint}/storage/resources";

        /// <summary>
        /// before uploadhistory file, get oss authorizations
        /// </summary>
        /// <param name="apiToken"></param>
        /// <param name="request"></param>
        /// <returns></returns>

        internal static async Task<Response> GetOssAuthorization(string apiToken,OssAuthorizationsRequest request)
        {
            // Sends the authorization request to the OSS URL, the step that comes before uploading
            // a file.
            var url = OssUrl;
            var postData = request.ToJson();
            try
            {
                using (HttpResult res = await HttpHelper.JsonPost(url, postData, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);
                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        // Only whether a token was given is logged, not its value. After that, the
                        // request body is logged for diagnosis.
                        LogHelper.Log.i("apitoken:" + (string.IsNullOrEmpty(apiToken) ? "empty" : "set"));
                        LogHelper.Log.e(postData);
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                // The original exception is kept as the inner exception. The method name becomes
                // the message, so callers can tell which request failed.
                throw new System.Net.WebException("GetOssAuthorization", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;

            }
        }


        //获取直接存储文件文件
        internal static async Task<Response> FindResource(string apiToken, FindResourceRequest request)
        {
            // Posts the lookup request to the storage URL. Unlike GetOssAuthorization, it logs the
            // request body before sending rather than only on failure.
            var url = StorageUrl ?? "";
            var postData = request.ToJson();
            try
            {
                LogHelper.Log.i(postData);
                using (HttpResult res = await HttpHelper.JsonPost(url, postData, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);
                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                throw new System.Net.WebException("FindResource", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
