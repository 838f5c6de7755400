/*
 * Static HTTP client for the media service's spleeter endpoints. One call posts a multipart form
 * to start a task, and the other fetches a task by its id. Both attach HttpHeaderHelper headers,
 * parse the JSON body into Response, and turn any failure into a logged null.
 */
using System;
using System.Collections.Generic;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Newtonsoft.Json;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.Media
{
    public class MediaServer
    {
        /// <summary>
        /// Computed once during type initialization, so UseEndPoint must already be set by
        /// InitConfig; later changes to UseEndPoint do not reach this URL.
        /// </summary>
        internal static string MediaUrl = "https://" + ServicesConfig.UseEndPoint + "/tasks/media";

        /// <summary>
        /// 创建音频分离任务 文件
        /// </summary>
        internal static async Task<Response> ExtractAccompanimentByFile(string apiToken, AccompanimentFileRequest accompanimentFileRequest)
        {
            string url = MediaUrl + "/spleeter";

            List<KeyValue> keyValues = new List<KeyValue>();
            keyValues.Add(new KeyValue("format", accompanimentFileRequest.format));
            // The file entry gets an empty value with the path as the third argument, while format
            // goes in as a plain value field.
            keyValues.Add(new KeyValue("file", "", accompanimentFileRequest.file));

            try
            {
                using (var httpResult = await HttpHelper.MutiFormDataPost(url, keyValues, true, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    // A non-OK status rethrows the result's exception into the catch below. If
                    // that exception is null, the throw raises NullReferenceException, which is
                    // caught too. Either way the caller gets null and never sees the exception
                    // itself.
                    if (httpResult.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(httpResult.Html);
                    }
                    else
                        throw httpResult.Exception;
                }
            }
            catch (Exception e)
            {
                LogHelper.Log.e(e.ToString());

                return null;
            }
        }

        /// <summary>
        /// 音频分离 task
        /// </summary>
        internal static async Task<Response> ExtractAccompanimentTask(string apiToken, string taskId)
        {
            // taskId is appended as is, with no escaping.
            string url = MediaUrl + "/spleeter/" + taskId;

            try
            {
                using (var httpResult = await HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    if (httpResult.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(httpResult.Html);
                    }
                    else
                        throw httpResult.Exception;
                }
            }
            catch (Exception e)
            {
                LogHelper.Log.e(e.ToString());

                return null;
            }
        }
    }
}
