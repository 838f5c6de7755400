/*
 * Wraps the speech-recognition endpoint in three calls. One starts recognition from an already
 * uploaded resource with a JSON body, one starts it from a local file with a multipart form, and
 * one queries a task's result by id. Each returns the deserialized Response on HTTP 200 and null
 * for any other status or any exception, which is only logged. Callers must treat null as failure.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class RecCloudIntelligentVoiceServer
    {
        /// <summary>
        /// Captured once at type initialization, like the playlists URL, so it reflects the
        /// endpoint chosen before this class is first used.
        /// </summary>
        internal static string IntelligentVoiceUrl = "https://" + RecCloudServiceConfig.RecCloudUseEndPoint + "/ai/recognition";

        internal async static Task<Response> AudioRecognitionByResource(string apiToken, RecognitionResourceRequest recognitionRequest)
        {
            var url = IntelligentVoiceUrl ?? "";
            // Serialized with JsonConvert's default settings, so null members of the request are
            // written as JSON null.
            var json = JsonConvert.SerializeObject(recognitionRequest);
            try
            {
                using (HttpResult result = await Http.HttpHelper.JsonPost(url, json, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    return null;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }

        internal async static Task<Response> AudioRecognitionByFile(string apiToken, RecognitionFileRequest recognitionRequest)
        {
            // Appends to the base URL, giving .../ai/recognition/recognition.
            var url = IntelligentVoiceUrl + "/recognition";
            List<KeyValue> keyValues = new List<KeyValue>();
            keyValues.Add(new KeyValue("language", recognitionRequest.language));
            // Non-string fields are sent as their ToString text; for example, a value of 1 is sent
            // as "1".
            keyValues.Add(new KeyValue("words", recognitionRequest.words.ToString()));
            keyValues.Add(new KeyValue("return_type", recognitionRequest.return_type.ToString()));
            keyValues.Add(new KeyValue("type", recognitionRequest.type.ToString()));
            keyValues.Add(new KeyValue("file", "", recognitionRequest.file));//内容是绝对文件路径
            try
            {
                // Any exception thrown by the multipart post is caught below and becomes a null
                // return.
                using (HttpResult result = await Http.HttpHelper.MutiFormDataPost(url, keyValues, true, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(true, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    return null;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }

        internal async static Task<Response> AudioRecognitionTask(string apiToken, string taskId)
        {
            // Example: taskId "t1" queries IntelligentVoiceUrl + "/t1"; the id is appended without
            // escaping.
            var url = IntelligentVoiceUrl + "/" + taskId;
            try
            {
                using (HttpResult result = await Http.HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    result.PrintExcetption(false, MethodBase.GetCurrentMethod().DeclaringType.Name);
                    if (result.Status == HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(result.Html);
                    }
                    return null;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return null;
            }
        }
    }
}
