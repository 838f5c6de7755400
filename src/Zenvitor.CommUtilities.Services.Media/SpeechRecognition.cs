/*
 * Runs a speech-recognition or subtitle job for a local file by filling in ServiceBase's hooks.
 * CheckRequestArgs rejects a missing file or one over 100 MiB. CreateTask maps the request args
 * onto a RecognitionFileRequest and sends it through IntelligentVoiceServer to obtain a task id,
 * and GetTaskResult polls that id into a RecognitionTaskResponse. CheckResult, GetProgress and
 * AfterConverter read that response, and AfterConverter returns its timed text segments. Failures
 * set the base-class fields message and netError and come back as an empty id or a null response.
 */
using Zenvitor.CommUtilities.Services.Base;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Caller-facing input; CreateTask copies each field onto the wire request, sending the enums
    /// as their numeric values.
    /// </summary>
    public class SpeechRecognitionRequestArgs
    {
        /// <summary>
        /// 文件路径
        /// </summary>
        public string FilePath { get; set; }

        /// <summary>
        /// zh-CN,en-US,ja-JP
        /// </summary>
        public string Language { get; set; }

        /// <summary>
        /// 字数限制 0-100
        /// </summary>
        public int Words { get; set; }

        /// <summary>
        /// Text is 0 and File is 1, and ReturnType defaults to Text because 0 is the enum default.
        /// </summary>
        public enum ReturnEnum
        {
            /// <summary>
            /// 纯文本
            /// </summary>
            Text = 0,

            /// <summary>
            /// srt
            /// </summary>
            File = 1,
        }

        /// <summary>
        /// 0 语音识别 1 生成字幕 2 生成带翻译字幕 3 生成安卓字幕
        /// </summary>
        public enum TypeEnum
        {
            Normal = 0,

            Subtitle = 1,

            SubtitleMoreLanguage = 2,

            SubtitleFast = 3,
        }

        public ReturnEnum ReturnType { get; set; }

        /// <summary>
        /// Defaults to 2, the same value that RecognitionRequest.type defaults to.
        /// </summary>
        public TypeEnum Type { get; set; } = TypeEnum.SubtitleMoreLanguage;

        public SpeechRecognitionRequestArgs(string filePath, string language)
        {
            FilePath = filePath;
            Language = language;
        }
    }

    /// <summary>
    /// Result of a run; ResultDetiels holds the recognized segments, or null when the run failed.
    /// </summary>
    public class SpeechRecognitionResultArgs : EventArgs, IResultArgs
    {
        public ResultStatue ResultStatue { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// 结果
        /// </summary>
        public List<ResultDetail> ResultDetiels { get; set; }
    }

    public class SpeechRecognition : ServiceBase<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>
    {
        public override Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, SpeechRecognitionResultArgs> CompletedCallback
        {
            get => base.CompletedCallback;
            set => base.CompletedCallback = value;
        }

        public override Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, int> ProgressCallback
        {
            get => base.ProgressCallback;
            set => base.ProgressCallback = value;
        }

        public override async Task<SpeechRecognitionResultArgs> DoConvertAsync(SpeechRecognitionRequestArgs args, string apiToken = "")
        {
            return await base.DoConvertAsync(args, apiToken);
        }

        /// <summary>
        /// A missing, null or empty path throws "file empty.", and a file over 104,857,600 bytes
        /// throws "file too large."; both are logged first, and the size check closes the stream on
        /// either branch.
        /// </summary>
        protected override async Task<bool> CheckRequestArgs(SpeechRecognitionRequestArgs args)
        {
            if (File.Exists(args.FilePath))
            {
                FileStream stream = File.Open(args.FilePath, FileMode.Open, FileAccess.Read);
                if (stream.Length > 1024 * 1024 * 100)
                {
                    LogHelper.Log.e("file too large.");

                    stream.Close();
                    throw new Exception("file too large.");
                }
                else
                    stream.Close();
            }
            else
            {
                LogHelper.Log.e("file empty.");
                throw new Exception("file empty.");
            }

            return true;
        }

        protected override async Task<string> CreateTask(SpeechRecognitionRequestArgs args)
        {
            // The enums are cast to int, so ReturnType File goes out as 1 and Type SubtitleFast as
            // 3; Words is sent unchanged.
            var fileRequest = new RecognitionFileRequest(args.FilePath, args.Language)
            {
                words = args.Words,
                return_type = (int) args.ReturnType,
                type = (int) args.Type,
            };

            return await CreateTaskByFile(fileRequest);
        }

        protected override async Task<ITaskResponse> GetTaskResult(string taskId)
        {
            // Skips the query when CreateTask produced no id, which CreateTaskByFile signals with
            // an empty string.
            if (string.IsNullOrEmpty(taskId))
                return null;

            try
            {
                var response = await IntelligentVoiceServer.AudioRecognitionTask(ApiToken, taskId);

                // On a 200 body, data is parsed as RecognitionTaskResponse. Otherwise message
                // keeps the server's text, or a fixed text when the reply is null.
                if (response != null && response.status == 200)
                {
                    var responseData = JsonConvert.DeserializeObject<RecognitionTaskResponse>(response.data.ToString());
                    if (responseData != null)
                        return responseData;
                }
                else
                    message = response != null ? response.message : "query task result empty";
            }
            catch (System.Net.WebException exception)
            {
                if (exception.Status == System.Net.WebExceptionStatus.Timeout)
                {
                    netError = true;
                }

                LogHelper.Log.e(exception.ToString());
            }
            catch (Exception e)
            {
                // This catch also records a message, so a parsing error surfaces as "query result
                // error" rather than as a silent null.
                message = "query result error";
                LogHelper.Log.e(e.ToString());
            }

            return null;
        }

        protected override async Task<bool> CheckResult(ITaskResponse taskResponse)
        {
            // Only a non-null result list is needed. state is not read, so a response carrying
            // segments counts as done whatever its state, and an empty list is accepted.
            if (taskResponse is RecognitionTaskResponse result && result.result != null)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the response's segments, with status and message passed through from
        /// resultArgsBase; no final 100 percent is reported here.
        /// </summary>
        protected override async Task<SpeechRecognitionResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase)
        {
            return new SpeechRecognitionResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = (taskResponse as RecognitionTaskResponse)?.result
            };
        }

        protected override async Task<SpeechRecognitionResultArgs> ConverterFailed(ResultArgsBase resultArgsBase)
        {
            return new SpeechRecognitionResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = null
            };
        }

        protected override async Task<int> GetProgress(ITaskResponse taskResponse)
        {
            // Uses the server's progress value directly. taskResponse must be a
            // RecognitionTaskResponse: for null or another type the cast yields null and reading
            // progress throws NullReferenceException.
            return (taskResponse as RecognitionTaskResponse).progress;
        }


        /// <summary>
        /// Returns the new task id, or an empty string on any failure. The reason goes into message
        /// when the service replied with a non-200 status or not at all.
        /// </summary>
        internal async Task<string> CreateTaskByFile(RecognitionFileRequest recognitionRequest)
        {
            try
            {
                var response = await IntelligentVoiceServer.AudioRecognitionByFile(ApiToken, recognitionRequest);
                if (response != null && response.status == 200)
                {
                    var responseData = JsonConvert.DeserializeObject<RecognitionResponseData>(response.data.ToString());
                    if (responseData != null)
                    {
                        return responseData.task_id;
                    }
                }
                else
                    message = response != null ? response.message : "create task result empty";
            }
            catch (System.Net.WebException exception)
            {
                if (exception.Status == System.Net.WebExceptionStatus.Timeout)
                {
                    netError = true;
                }

                LogHelper.Log.e(exception.ToString());
            }
            catch (Exception e)
            {
                LogHelper.Log.e(e.ToString());
            }

            return string.Empty;
        }
    }
}
