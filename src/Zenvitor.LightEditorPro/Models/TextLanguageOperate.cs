/*
 * Builds text-to-speech API URLs from a base address chosen per request plus fixed paths, sends
 * them through HttpRequestHelper, and returns the response's data as text. UseEndPoint is
 * re-evaluated on each call, so a change to the test-endpoint setting or region applies from the
 * next request on. Language listing sends no token, while voice search, task creation and task
 * query all pass apiToken. The methods share no state beyond the static logger and the URL fields,
 * and none of them requires another to run first.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;
using log4net;
using Newtonsoft.Json;
using System.Net;

namespace Zenvitor.LightEditorPro.Models
{
    /// <summary>
    /// Thin wrappers around the text-to-speech HTTP API. Every call returns the raw data JSON, or
    /// an empty string after logging a failure.
    /// </summary>
    public class TextLanguageOperate
    {
        /// <summary>
        /// One logger serves all four calls; each message starts with the method name, which is the
        /// only way to tell the failures apart, because every caller just gets an empty string.
        /// </summary>
        private static ILog log = LogManager.GetLogger(typeof(TextLanguageOperate));

        private static string endPoint = "https://aw.service.example/app/reccloud/v2";
        private static string endPointOverside = "https://gw.service.example/app/reccloud/v2";
        private static string endPointDev = "https://devaw.service.example/app/reccloud/v2";
        private static string endPointDevOverside = "https://devgw.service.example/app/reccloud/v2";
        //返回支持的语言列表
        private static string languageVoiceurl = "/open/ai/audio/speech/language";
        //根据语言和声音类型筛选配音
        private static string voiceSearch = "/ai/audio/speech/voice";
        //文本转语音任务创建
        private static string textToVoiceTask = "/ai/audio/speech";
        //文本转语音任务查询
        private static string voiceTaskQuery = "/ai/audio/speech/";

        /// <summary>
        /// Picks one of four base URLs, first by the test-endpoint setting and then by region, e.g.
        /// test plus non-Chinese region gives endPointDevOverside.
        /// </summary>
        public static string UseEndPoint
        {
            get
            {
                // Each of the four branches below assigns one of the static fields, so this empty
                // value never survives to the return.
                var endpoint = "";
                // Both flags are read on every access rather than cached, so no restart is needed
                // to switch endpoints.
                var isChnineseRegion = App.IsChineseRegion;
                var useTestEndpoint = AppSettings.UseTestEndPoint;
                if (useTestEndpoint)
                {
                    if (isChnineseRegion)
                    {
                        endpoint = endPointDev;

                    }
                    else
                    {
                        endpoint = endPointDevOverside;
                    }
                }
                else
                {
                    if (isChnineseRegion)
                    {
                        endpoint = endPoint;
                    }
                    else
                    {
                        endpoint = endPointOverside;
                    }
                }
                return endpoint;
            }

        }


        /// <summary>
        /// 获取全部语言
        /// </summary>
        /// <param name="type">女性female、男性male</param>
        /// <returns></returns>
        public static string GetAllLanguageVoiceJson(string type = "female")
        {
            // The gender is appended as given, so the default call ends in "?gender=female";
            // unlike the other three calls, this request carries no token.
            var url = UseEndPoint + languageVoiceurl + "?gender=" + type;
            string json = string.Empty;
            var httpRes = HttpRequestHelper.HttpGet(url);
            if (httpRes != null)
            {
                // Only an exact 200 counts as success, so any other status, even another 2xx code,
                // is logged and yields an empty string.
                if (httpRes.status == (int)System.Net.HttpStatusCode.OK)
                {
                    // data is converted with ToString, so callers deserialize the text themselves.
                    // An empty string means failure, and no exception is thrown.
                    json = httpRes.data.ToString();
                }
                else
                {
                    log.Error(string.Format("GetAllLanguageVoiceJson failed! status:{0}，message:{1}", httpRes.status, httpRes.message));
                }
            }
            else
            {
                // A null result from HttpRequestHelper has no status or message to report, so only
                // the method name is logged.
                log.Error(string.Format("GetAllLanguageVoiceJson failed!"));
            }
            return json;
        }

        /// <summary>
        /// 筛选语言配音
        /// </summary>
        /// <param name="type">女性female、男性male</param>
        /// <param name="language">语言</param>
        /// <param name="text">例句</param>
        /// <returns></returns>
        public static string SearchVoiceJson(string apiToken, string type = "female", string language = "", string text = "")
        {
            // Every parameter is URL-encoded so that characters such as & or # stay inside their value.
            var url = UseEndPoint + voiceSearch + "?gender=" + WebUtility.UrlEncode(type) + "&language=" + WebUtility.UrlEncode(language) + "&text=" + WebUtility.UrlEncode(text);
            string json = string.Empty;
            // The token is passed to HttpRequestHelper alongside the URL; how it is attached to
            // the request is decided there.
            var httpRes = HttpRequestHelper.HttpGet(url, apiToken);
            if (httpRes != null)
            {
                if (httpRes.status == (int)System.Net.HttpStatusCode.OK)
                {
                    json = httpRes.data.ToString();
                }
                else
                {
                    log.Error(string.Format("SearchVoiceJson failed! status:{0}，message:{1}", httpRes.status, httpRes.message));
                }
            }
            else
            {
                log.Error(string.Format("SearchVoiceJson failed!"));
            }
            // Callers can't tell a failed search from a failed request here, since both return an
            // empty string.
            return json;
        }

        /// <summary>
        /// 文本转语音
        /// </summary>
        /// <param name="text">输入文本</param>
        /// <param name="voice">声音</param>
        /// <returns></returns>
        public static string CreateVoiceTask(string apiToken, string text, string voice, bool listening = false)
        {
            var url = UseEndPoint + textToVoiceTask;
            var param = "";

            // Both bodies request mp3; the listening variant adds ttl = 10, and the other body has
            // no ttl key at all.
            if (listening)
            {
                var listeningObj = new
                {
                    text = text,
                    voice = voice,
                    type = "mp3",
                    ttl = 10
                };
                param = Newtonsoft.Json.JsonConvert.SerializeObject(listeningObj);
            }
            else
            {
                // The property names come from the parameter names, so the JSON keys are "text",
                // "voice" and "type", the same keys the listening body uses.
                var obj = new
                {
                    text,
                    voice,
                    type = "mp3",
                };
                param = Newtonsoft.Json.JsonConvert.SerializeObject(obj);
            }

            string json = string.Empty;
            // This is the only POST in the class; the JSON body and the token both go to
            // HttpRequestHelper.HttpPost.
            var httpRes = HttpRequestHelper.HttpPost(url, param, apiToken);
            if (httpRes != null)
            {
                if (httpRes.status == (int)System.Net.HttpStatusCode.OK)
                {
                    json = httpRes.data.ToString();
                }
                else
                {
                    log.Error(string.Format("CreateVoiceTask failed! status:{0}，message:{1}", httpRes.status, httpRes.message));
                }
            }
            else
            {
                log.Error(string.Format("CreateVoiceTask failed!"));
            }
            // The caller gets the task data JSON on success or an empty string on failure, so it
            // must check for empty before parsing a task id to pass to VoiceTaskQuery.
            return json;
        }

        /// <summary>
        /// 查询文本转语音任务
        /// </summary>
        /// <param name="taskId"></param>
        /// <returns></returns>
        public static string VoiceTaskQuery(string apiToken, string taskId)
        {
            // voiceTaskQuery ends with '/', so the task id becomes the last path segment.
            var url = UseEndPoint + voiceTaskQuery + taskId;

            string json = string.Empty;
            // The query is a plain GET with the token and no body, so it can be repeated with the
            // same id as often as needed.
            var httpRes = HttpRequestHelper.HttpGet(url, apiToken);
            if (httpRes != null)
            {
                if (httpRes.status == (int)System.Net.HttpStatusCode.OK)
                {
                    json = httpRes.data.ToString();
                }
                else
                {
                    log.Error(string.Format("VoiceTaskQuery failed! status:{0}，message:{1}", httpRes.status, httpRes.message));
                }
            }
            else
            {
                log.Error(string.Format("VoiceTaskQuery failed!"));
            }
            // Like the other calls, this returns an empty string on any failure, so a caller
            // polling a task cannot tell a failed query from a failed request.
            return json;
        }

    }
}
