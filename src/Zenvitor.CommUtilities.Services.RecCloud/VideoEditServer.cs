/*
 * After a file has been uploaded to OSS, posts its resource id and full resource data to the
 * editor's video-info endpoint so the server caches that information. A 200 reply is parsed into a
 * Response. A network failure is rethrown as a WebException named after the method, and other
 * failures are logged and return null.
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
    internal class VideoEditServer
    {
        /// <summary>
        /// Built once from the configured endpoint when the class is first used; each request
        /// appends its own path to it.
        /// </summary>
        internal static string VideoEditUrl = $"https://{RecCloudServiceConfig.RecCloudUseEndPoint}/editor";
        /// <summary>
        /// after oss upload hitsory files finished. 
        /// 上传文件到oss成功后，通知服务器做缓存。
        /// </summary>
        /// <param name="apiToken"></param>
        /// <param name="ossResourceData"></param>
        /// <returns></returns>
        internal static async Task<Response> SetVideoInfoCache(string apiToken,GartarenVideoOssResourceData ossResourceData)
        {
            string url = VideoEditUrl + "/video-info";
            // The resource id is sent twice: at the top level and inside video_info, where the
            // whole OSS resource data is embedded.
            var request = new EditorVideoInfoRequest
            {
               resource_id = ossResourceData.ResourceId,
                video_info = ossResourceData
            };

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
                        // A non-OK reply that carries no exception returns null instead of
                        // throwing, so the caller sees the same result as for a logged failure.
                        if (res.Exception != null)
                        {
                            throw res.Exception;
                        }

                        return null;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                // Wrapping keeps the original exception as the inner exception. The caller can
                // then treat it as a network error, while the method name in the message shows
                // which request failed.
                throw new System.Net.WebException("SetVideoInfoCache", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
