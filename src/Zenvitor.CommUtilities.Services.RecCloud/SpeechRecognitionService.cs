/*
 * Runs speech recognition on a local audio file by filling in the steps of the polling base class.
 * CreateTask hashes the file, uploads it to storage with that hash as a file_md5 tag, and creates
 * a recognition task from the returned uri and the request language. GetTaskResult then queries
 * the task and deserializes a RecognitionTaskResponse whose state and progress drive the base
 * loop, and AfterConverter hands its result to the caller. Failures while creating or querying
 * become an empty id or null, with message set, and timeouts set netError, so the base class picks
 * the final status.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.Oss.Models;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using LogHelper = Zenvitor.CommUtilities.Services.Base.LogHelper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// Speech recognition: uploads the audio to storage, creates a task from the stored URI, then
    /// polls it through the base class.
    /// </summary>
    public class SpeechRecognitionService : RecCloudTaskServiceBase<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>
    {
        /// <summary>
        /// Used only by CreateTask for the upload; its events go to handlers that do nothing.
        /// </summary>
        private RecCloudOssService recCloudOssService;

        public SpeechRecognitionService()
        {
            recCloudOssService = new RecCloudOssService();
            // Upload progress is dropped so it does not mix with the task progress reported by the
            // base class.
            recCloudOssService.ProgressChanged = OnProgressChanged;
            recCloudOssService.Completed = OnOssCompleted;

        }
        public override Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, SpeechRecognitionResultArgs> CompletedCallback { get => base.CompletedCallback; set => base.CompletedCallback = value; }
        public override Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, int> ProgressCallback { get => base.ProgressCallback; set => base.ProgressCallback = value; }

        public override async Task<SpeechRecognitionResultArgs> DoConvertAsync(SpeechRecognitionRequestArgs args, string apiToken = "")
        {
            return await base.DoConvertAsync(args, apiToken);
        }

        /// <summary>
        /// A missing file throws instead of returning false, so the exception reaches the
        /// DoConvertAsync caller and the parameter error branch is not used.
        /// </summary>
        protected override async Task<bool> CheckRequestArgs(SpeechRecognitionRequestArgs args)
        {
            // Only the file path is checked; Language is passed on as it is.
            if (!File.Exists(args.FilePath))
            {
                LogHelper.Log.e($"file empty.");
                throw new Exception("file empty.");
            }
            return true;
        }

        /// <summary>
        /// Returns an empty string on any failure and sets message, which the base class reports as
        /// Failed.
        /// </summary>
        protected override async Task<string> CreateTask(SpeechRecognitionRequestArgs args)
        {
            try
            {
                var tags = new Dictionary<string, string>();
                // Hashing runs on a worker thread so that a large file does not block the caller
                // while it is read.
                string fileMd5 = await Task.Factory.StartNew(() =>
                {
                    return Utils.ComputeFileMD5(args.FilePath);
                });
                tags.Add("file_md5", fileMd5);
                // The uid is passed empty; the token comes from ApiToken, which DoConvertAsync
                // sets when given one.
                var ossResource = await recCloudOssService.UploadFile(args.FilePath, ApiToken, "", fileMd5, tags, true);

                // The task is created from the stored copy's uri, not from the local file.
                if (ossResource != null && !string.IsNullOrEmpty(ossResource.uri))
                {
                    var resourceRequest = new RecognitionResourceRequest(ossResource.uri, args.Language);


                    // A failure inside CreateTaskByResourceId returns an empty string and may set
                    // message or netError itself.
                    return await CreateTaskByResourceId(resourceRequest);
                }
                else
                {
                    message = "Upload response Empty.";
                    return "";
                }
            }
            catch (Exception e)
            {
                // Hashing and upload exceptions of any kind end here without setting netError, so
                // the base class reports Failed with this text.
                message = "Upload error." + e.Message;
                LogHelper.Log.e(e.ToString());
                return "";
            }
        }

        /// <summary>
        /// Null means the query failed and counts toward the base class limit of 6 failures.
        /// </summary>
        protected override async Task<ITaskResponse> GetTaskResult(string taskId)
        {
            // An empty id gives null, which the base class counts as a failed query.
            if (string.IsNullOrEmpty(taskId))
            {
                return null;
            }

            try
            {
                var response = await RecCloudIntelligentVoiceServer.AudioRecognitionTask(ApiToken, taskId);
                if (response != null && response.status == 200)
                {
                    // The data is turned back into JSON text and deserialized, so fields it lacks
                    // keep their defaults; if data is null, ToString throws and the general catch
                    // below handles it.
                    var data = JsonConvert.DeserializeObject<RecognitionTaskResponse>(response.data.ToString());
                    if (data != null)
                    {
                        return data;
                    }
                }
                else
                {
                    if (response != null)
                    {
                        // A non-200 reply passes on the server message; each failed query
                        // overwrites message, so the last one is what a failed run reports.
                        message = response.message;
                    }
                    else
                    {
                        message = "query task result empty";
                    }
                }
            }
            catch (WebException webEx)
            {
                // Only timeouts set netError; other web errors just count as failed queries.
                if (webEx.Status == WebExceptionStatus.Timeout)
                {
                    netError = true;
                }
                LogHelper.Log.e(webEx.ToString());
            }
            catch (Exception ep)
            {
                // Deserialization and other non-web errors land here and also count as failed
                // queries.
                message = "query result error";
                LogHelper.Log.e(ep.ToString());
            }

            return null;
        }

        protected override async Task<bool> CheckResult(ITaskResponse taskResponse)
        {
            // A response of another type or one without result is rejected; the base class then
            // reports Failed with the state in its message.
            if (taskResponse is RecognitionTaskResponse)
            {

                var recognitionTaskResponse = taskResponse as RecognitionTaskResponse;
                if (recognitionTaskResponse != null && recognitionTaskResponse.result != null)
                {
                    return true;
                }
            }

            return false;
        }

        protected override async Task<SpeechRecognitionResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase)
        {
            // ResultDetiels carries the recognition result, while status and message come from the
            // base class.
            return new SpeechRecognitionResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = (taskResponse as RecognitionTaskResponse)?.result
            };
        }

        protected override async Task<SpeechRecognitionResultArgs> ConverterFailed(ResultArgsBase resultArgsBase)
        {
            // Failure results never carry details, whatever status the base class chose.
            return new SpeechRecognitionResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = null
            };
        }

        protected override async Task<int> GetProgress(ITaskResponse taskResponse)
        {
            // Throws if the response is not a RecognitionTaskResponse; GetTaskResult only ever
            // returns that type.
            return (taskResponse as RecognitionTaskResponse).progress;
        }

        /// <summary>
        /// Returns the task id on success and an empty string on failure; message is set for a
        /// non-200 or missing reply but not when an exception is caught.
        /// </summary>
        internal async Task<string> CreateTaskByResourceId(RecognitionResourceRequest recognitionResourceRequest)
        {
            try
            {
                var response = await RecCloudIntelligentVoiceServer.AudioRecognitionByResource(ApiToken, recognitionResourceRequest);
                if (response != null && response.status == 200)
                {
                    var data = new RecognitionResponseData();
                    // Example: text containing task_id is parsed as a JSON object and that field
                    // taken, while any other text is used whole as the id.
                    var str = response.data.ToString();
                    // The data may be an object holding task_id or a bare id string; a plain
                    // substring test decides which.
                    if (str.Contains("task_id"))
                    {
                        var jObject = JObject.Parse(str);
                        // If the JSON has no task_id, task_id stays unset and that value is what
                        // gets returned.
                        if (jObject != null && jObject["task_id"] != null)
                        {
                            data.task_id = jObject["task_id"].ToString();
                        }
                    }
                    else
                    {
                        data.task_id = str;
                    }
                    if (data != null)
                    {
                        return data.task_id;
                    }
                }
                else
                {
                    if (response != null)
                    {
                        message = response.message;
                    }
                    else
                    {
                        message = "create task result empty";
                    }
                }
            }
            catch (WebException webEx)
            {
                if (webEx.Status == WebExceptionStatus.Timeout)
                {
                    // netError is not read on the base class's empty task id path, so a creation
                    // timeout is still reported as Failed with the current message.
                    netError = true;
                }
                LogHelper.Log.e(webEx.ToString());
            }
            catch (Exception ep)
            {
                // Other errors are only logged; message is left unchanged.
                LogHelper.Log.e(ep.ToString());
            }

            return string.Empty;
        }

        /// <summary>
        /// Like CreateTaskByResourceId, but expects the data to deserialize directly into
        /// RecognitionResponseData.
        /// </summary>
        internal async Task<string> CreateTaskByFile(RecognitionFileRequest recognitionRequest)
        {
            try
            {
                var response = await RecCloudIntelligentVoiceServer.AudioRecognitionByFile(ApiToken, recognitionRequest);
                if (response != null && response.status == 200)
                {
                    // If the data has no task_id, null is returned, which the base class treats
                    // like an empty id.
                    var data = JsonConvert.DeserializeObject<RecognitionResponseData>(response.data.ToString());
                    if (data != null)
                    {
                        return data.task_id;
                    }
                }
                else
                {
                    if (response != null)
                    {
                        message = response.message;
                    }
                    else
                    {
                        message = "create task result empty";
                    }
                }
            }
            catch (WebException webEx)
            {
                if (webEx.Status == WebExceptionStatus.Timeout)
                {
                    netError = true;
                }
                LogHelper.Log.e(webEx.ToString());
            }
            catch (Exception ep)
            {
                LogHelper.Log.e(ep.ToString());
            }

            return string.Empty;
        }

        /// <summary>
        /// Upload events are ignored; progress reported to callers comes only from task polling.
        /// </summary>
        private void OnOssCompleted(object sender, AliyunUploadResult e)
        {
        }

        private void OnProgressChanged(object sender, ProgressArgs e)
        {
        }
    }
}
