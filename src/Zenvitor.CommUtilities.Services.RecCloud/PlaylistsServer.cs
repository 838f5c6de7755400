/*
 * Calls the playlists endpoint to create a playlist and to add videos to one, posting JSON with
 * bearer headers and deserializing the reply into Response. Both methods share one error path. A
 * non-OK status throws the result's exception, a WebException is rewrapped with the method name
 * and propagates, and any other exception is logged and turned into a null result.
 */
using System;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Http;
using System.Net;
using Newtonsoft.Json;
using System.Reflection;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using LogHelper = Zenvitor.CommUtilities.Services.Base.LogHelper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal static class PlaylistsServer
    {
        /// <summary>
        /// This static initializer runs once, when the class is first initialized, so it captures
        /// RecCloudUseEndPoint as it is at that moment; a later InitConfig that changes the
        /// endpoint is not reflected here.
        /// </summary>
        internal static string PlaylistsUrl = "https://" + RecCloudServiceConfig.RecCloudUseEndPoint + "/playlists";

        internal async static Task<Response> CreatePlayList(string apiToken, CreatePlayListRequest createPlayListRequest)
        {
            var url = PlaylistsUrl ?? "";
            var strbody = createPlayListRequest.ToJson();
            try
            {
                LogHelper.Log.i("request:" + strbody);
                // The using block disposes the HttpResult after the body has been read or the
                // exception thrown.
                using (HttpResult result = await Http.HttpHelper.JsonPost(url, strbody, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        LogHelper.Log.i("response:" + result.Html);
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("response:" + result.Html);
                        // Throwing here lands in one of the catch blocks below, so a WebException
                        // escapes to the caller while other exception types end as a null return.
                        throw result.Exception;
                    }
                }
            }
            catch (WebException wex)
            {
                throw new WebException("CreatePlayList", wex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }

        internal async static Task<Response> AddVideoToPlayList(string apiToken, string playlistUniqid, string[] videoUniqids)
        {
            // Example: playlistUniqid "p1" yields PlaylistsUrl + "/p1/videos"; the id is inserted
            // without escaping.
            var url = PlaylistsUrl + "/" + playlistUniqid + "/videos";
            var request = new AddVideoToPlayListRequest();
            request.video_uniqids = videoUniqids;
            var strbody = request.ToJson();
            try
            {
                LogHelper.Log.i("request:" + strbody);
                using (HttpResult result = await Http.HttpHelper.JsonPost(url, strbody, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        // Unlike CreatePlayList, the successful response body is not logged here.
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("response:" + result.Html);
                        throw result.Exception;
                    }
                }
            }
            catch (WebException wex)
            {
                throw new WebException("AddVideoToPlayList", wex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
