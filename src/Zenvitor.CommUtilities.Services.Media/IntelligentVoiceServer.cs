/*
 * Wraps the audio task service's HTTP calls. Recognition can be submitted either as a JSON
 * description of a resource or as a multipart file upload, and speech synthesis is submitted as
 * JSON. Results for both are polled later with a GET on a task id. Each method builds its URL from
 * the shared static base, adds a service header built from the caller's API token, and
 * deserializes a 200 response body into a Response. A non-OK status is thrown into the same catch
 * as network and parse errors, so the caller gets null and cannot tell one failure from another.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// All members are static and internal, so calls share nothing but the base URL.
    /// </summary>
    public class IntelligentVoiceServer
    {
        /// <summary>
        /// Built once, when the type is first used, from UseEndPoint. Configuration must be set
        /// before that first use.
        /// </summary>
        internal static string IntelligentVoiceUrl = "https://" + ServicesConfig.UseEndPoint + "/tasks/audio";

        /// <summary>
        /// 音频识别 resource
        /// </summary>
        internal static async Task<Response> AudioRecognitionByResource(string apiToken, RecognitionResourceRequest recognitionRequest)
        {
            // Resource-based recognition is sent as a JSON body, unlike the multipart file upload.
            string url = IntelligentVoiceUrl + "/recognition";

            // Serialization runs before the try, so an exception thrown here leaves the method as
            // a faulted task instead of being logged and returned as null.
            var request = JsonConvert.SerializeObject(recognitionRequest);

            try
            {
                // The using block disposes the HTTP result after its Html text has been read and
                // parsed.
                using (var httpResult = await HttpHelper.JsonPost(url, request, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    // Only 200 counts as success. Any other 2xx code, such as 202, also takes the
                    // throw branch.
                    if (httpResult.Status == System.Net.HttpStatusCode.OK)
                    {
                        // If the body is not valid JSON for Response, the exception is raised
                        // inside the try and also ends as null.
                        return JsonConvert.DeserializeObject<Response>(httpResult.Html);
                    }
                    else
                        throw httpResult.Exception;
                }
            }
            catch (Exception e)
            {
                LogHelper.Log.e(e.ToString());

                // Every failure, including a non-OK status, is logged and turned into null for the
                // caller.
                return null;
            }
        }

        /// <summary>
        /// 音频识别 文件
        /// </summary>
        internal static async Task<Response> AudioRecognitionByFile(string apiToken, RecognitionFileRequest recognitionRequest)
        {
            // This is the same endpoint as resource recognition; the two requests differ only in
            // how the body is encoded.
            string url = IntelligentVoiceUrl + "/recognition";

            // Multipart form fields. Numeric options are sent as their decimal text.
            List<KeyValue> keyValues = new List<KeyValue>();
            // The form is built outside the try, so a null recognitionRequest throws out of the
            // method rather than returning null.
            keyValues.Add(new KeyValue("language", recognitionRequest.language));
            keyValues.Add(new KeyValue("words", recognitionRequest.words.ToString()));
            keyValues.Add(new KeyValue("return_type", recognitionRequest.return_type.ToString()));
            keyValues.Add(new KeyValue("type", recognitionRequest.type.ToString()));
            // The third argument carries the local file path, so this entry becomes the uploaded
            // file part.
            keyValues.Add(new KeyValue("file", "", recognitionRequest.file));

            try
            {
                using (var httpResult = await HttpHelper.MutiFormDataPost(url, keyValues, true, HttpHeaderHelper.CreatServiceHeader(apiToken)))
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

        /// <summary>
        /// 音频识别 task
        /// </summary>
        internal static async Task<Response> AudioRecognitionTask(string apiToken, string taskId)
        {
            // The task id is appended to the path unescaped.
            string url = IntelligentVoiceUrl + "/recognition/" + taskId;

            // Each call makes one GET with no retry or delay, so callers must call again to poll
            // until the task finishes.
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

        /// <summary>
        /// 音频合成
        /// </summary>
        internal static async Task<Response> AudioSynthesis(string apiToken, SpeechSynthesisRequest speechSynthesisRequest)
        {
            // Synthesis follows the same JSON submit pattern as resource recognition, but under
            // the speech path.
            string url = IntelligentVoiceUrl + "/speech";

            // As in the resource recognition method, this serialization runs outside the try, so
            // its failures are not converted to null.
            var request = JsonConvert.SerializeObject(speechSynthesisRequest);

            try
            {
                using (var httpResult = await HttpHelper.JsonPost(url, request, HttpHeaderHelper.CreatServiceHeader(apiToken)))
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

        /// <summary>
        /// 音频合成
        /// </summary>
        internal static async Task<Response> AudioSynthesisTask(string apiToken, string taskId)
        {
            string url = IntelligentVoiceUrl + "/speech/" + taskId;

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

                // A null result here means only that the poll failed; it does not say whether the
                // task itself has finished.
                return null;
            }
        }
    }
}
