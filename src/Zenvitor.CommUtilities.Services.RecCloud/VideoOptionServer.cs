/*
 * Wraps three video calls: editing a video's info with a PUT to /videos/{uniqid}, reading a play
 * URL with a GET to /videos/play-url, and checking existence with a GET to
 * /videos/{uniqid}/exists. Each builds its URL from VideoOptionUrl at call time, sends the service
 * header made from the API token and parses only an OK body into a Response. All three share one
 * failure contract: a non-OK status throws res.Exception, a WebException is logged and rethrown
 * wrapped with the method name, and any other exception is logged and becomes a null return.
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
    internal class VideoOptionServer
    {
        /// <summary>
        /// Public and not readonly, so any code can replace it; each call reads the current value
        /// when building its URL.
        /// </summary>
        public static string VideoOptionUrl = $"https://{RecCloudServiceConfig.RecCloudUseEndPoint}/videos";
   
        /// <summary>
        /// 修改视频
        /// </summary>
        /// <param name="apiToken"></param>
        /// <returns></returns>
        internal static async Task<Response> VideoInfoEdit(string apiToken, string uniqid, VideoEditRequest request)
        {
            // uniqid goes into the path without escaping, so it must already be URL-safe.
            var url = VideoOptionUrl + "/" + uniqid;
            // Serialised before the try, so an exception from ToJson reaches the caller directly
            // instead of becoming null.
            var postData = request.ToJson();
            try
            {
                LogHelper.Log.i("uniqid:" + uniqid +", postData:"+ postData);
                // Uses PUT with an explicit JSON content type, unlike the POST helpers used
                // elsewhere.
                using (HttpResult res = await HttpHelper.Put(url, postData, HttpHeaderHelper.CreatServiceHeader(apiToken),"application/json"))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);

                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        LogHelper.Log.i("response:" + res.Html);
                        // A body that is not valid Response JSON throws here and ends in the null
                        // return below.
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        // Records only whether a token was given, not its value.
                        LogHelper.Log.i("apitoken:" + (string.IsNullOrEmpty(apiToken) ? "empty" : "set"));
                        // When res.Exception is null, throwing it raises NullReferenceException,
                        // which the general catch turns into null; a WebException here is
                        // rewrapped instead.
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                // Logged here before wrapping, so the same failure may be logged again by the
                // caller.
                LogHelper.Log.e(ex.ToString());
                throw new System.Net.WebException("VideoInfoEdit", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// 获取视频播放地址
        /// </summary>
        /// <param name="apiToken"></param>
        /// <param name="videoPlayUrlRequest"></param>
        /// <returns></returns>
        internal static async Task<Response> GetVideoPlayUrl(string apiToken, VideoPlayUrlRequest videoPlayUrlRequest)
        {
            var url = VideoOptionUrl + "/play-url";
            try
            {
                // The request object is first read inside the try, so a null request is logged and
                // gives null rather than escaping.
                LogHelper.Log.i("uniqid:" + videoPlayUrlRequest.uniqid);
                // Query values are concatenated without URL encoding; a null app_lang yields an
                // empty value.
                url = url + "?uniqid=" + videoPlayUrlRequest.uniqid + "&app_lang=" + videoPlayUrlRequest.app_lang;
                using (HttpResult res = await HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);

                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("apitoken:" + (string.IsNullOrEmpty(apiToken) ? "empty" : "set"));
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                LogHelper.Log.e(ex.ToString());
                throw new System.Net.WebException("GetVideoPlayUrl", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                // Callers cannot tell a null request, a malformed body or an error without a
                // WebException apart; all give null.
                return null;
            }
        }

        /// <summary>
        /// 查询视频是否已经存在
        /// </summary>
        /// <param name="apiToken"></param>
        /// <param name="uniqid"></param>
        /// <returns></returns>
        internal static async Task<Response> CheckVideoExists(string apiToken,string uniqid)
        {
            // E.g. uniqid "abc" gives ".../videos/abc/exists".
            var url = VideoOptionUrl + "/" + uniqid + "/exists";
            try
            {
                LogHelper.Log.i("uniqid:" + uniqid);
                using (HttpResult res = await HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);

                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("apitoken:" + (string.IsNullOrEmpty(apiToken) ? "empty" : "set"));
                        // A non-OK status, such as 404, is never parsed; the outcome depends only
                        // on what res.Exception holds.
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                LogHelper.Log.e(ex.ToString());
                // Only this path propagates to callers, so they must catch WebException as well as
                // check for null.
                throw new System.Net.WebException("CheckVideoExists", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
