/*
 * Turns text into an audio file on disk through the speech-synthesis service by filling in
 * ServiceBase's hooks. CheckRequestArgs records the save path in the SavePath property and
 * requires both text and a path. CreateTask sends the voice settings and returns a task id, which
 * GetTaskResult polls into a SynthesisTaskResponseData. Once CheckResult sees a file address in
 * that response, AfterConverter downloads it and writes it to the recorded SavePath. Failures set
 * the base-class fields message and netError, and here the request check returns false instead of
 * throwing.
 */
using Zenvitor.CommUtilities.Services.Base;
using System;
using System.Net;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Http;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Caller input. CreateTask copies every field except SavePath onto SpeechSynthesisRequest;
    /// SavePath only decides where the download is written.
    /// </summary>
    public class SpeechSynthesisRequestArgs
    {
        /// <summary>
        /// 文件保存路径
        /// </summary>
        public string SavePath { get; set; }

        /// <summary>
        /// 文本内容
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// xiaoyun,xiaogang,ruilin,siqi,sijia,donna,annie
        /// </summary>
        public string Voice { get; set; } = "xiaoyun";

        /// <summary>
        /// 声量
        /// </summary>
        public int Volume { get; set; } = 50;

        /// <summary>
        /// 语速
        /// </summary>
        public int SpeechRate { get; set; }

        /// <summary>
        /// 音调
        /// </summary>
        public int PitchRate { get; set; }

        /// <summary>
        /// 文件名称
        /// </summary>
        public string Filename { get; set; }

        /// <summary>
        /// mp3,wav
        /// </summary>
        public string Format { get; set; } = "mp3";

        /// <summary>
        /// 采样率
        /// </summary>
        public int SampleRate { get; set; } = 16000;

        public SpeechSynthesisRequestArgs(string savePath, string text)
        {
            SavePath = savePath;
            Text = text;
        }
    }

    /// <summary>
    /// ResultDetiels holds the local save path on success, the remote file address when the
    /// download fails, and an empty string from ConverterFailed.
    /// </summary>
    public class SpeechSynthesisResultArgs : EventArgs, IResultArgs
    {
        public ResultStatue ResultStatue { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// 结果
        /// </summary>
        public string ResultDetiels { get; set; }
    }

    public class SpeechSynthesis : ServiceBase<SpeechSynthesisRequestArgs, SpeechSynthesisResultArgs>
    {
        /// <summary>
        /// Set by CheckRequestArgs and read by AfterConverter, so a download is written to the path
        /// of the most recently checked request on this instance.
        /// </summary>
        public string SavePath { get; set; }

        public override Action<IService<SpeechSynthesisRequestArgs, SpeechSynthesisResultArgs>, SpeechSynthesisResultArgs> CompletedCallback
        {
            get { return base.CompletedCallback; }
            set { base.CompletedCallback = value; }
        }

        public override Action<IService<SpeechSynthesisRequestArgs, SpeechSynthesisResultArgs>, int> ProgressCallback
        {
            get { return base.ProgressCallback; }
            set { base.ProgressCallback = value; }
        }

        public override async Task<SpeechSynthesisResultArgs> DoConvertAsync(SpeechSynthesisRequestArgs args,
            string apiToken = "")
        {
            return await base.DoConvertAsync(args, apiToken);
        }

        protected override async Task<SpeechSynthesisResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase)
        {
            // Expects taskResponse to be a SynthesisTaskResponseData with a file address, which is
            // what CheckResult tests for. resultArgsBase is not used, so status and message are
            // decided here.
            var taskResult = taskResponse as SynthesisTaskResponseData;
            // The download goes to the returned address without the service headers.
            using (var result = await HttpHelper.Get(taskResult.file))
            {
                switch (result.Status)
                {
                    case HttpStatus.OK:
                        // The body is written to SavePath using the response's ContentLength;
                        // Message carries whatever message currently holds.
                        HttpHelper.ReadAllAsFile(result.Stream, result.HttpWebResponse.ContentLength, SavePath);
                        return new SpeechSynthesisResultArgs()
                        {
                            ResultStatue = ResultStatue.Success,
                            Message = message,
                            ResultDetiels = SavePath
                        };
                    // Any non-OK status reports Exception and hands back the remote address
                    // instead of a local path.
                    default:
                        return new SpeechSynthesisResultArgs()
                        {
                            ResultStatue = ResultStatue.Exception,
                            Message = "download file error",
                            ResultDetiels = taskResult.file
                        };
                }
            }
        }

        protected override async Task<bool> CheckRequestArgs(SpeechSynthesisRequestArgs args)
        {
            // SavePath is assigned before validation, so even a rejected request overwrites it,
            // with null when args is null.
            SavePath = args?.SavePath;
            // Returns false instead of throwing; for example, empty Text with a valid path fails
            // the check.
            return args != null && (!string.IsNullOrEmpty(args.Text) && !string.IsNullOrEmpty(args.SavePath));
        }

        protected override async Task<bool> CheckResult(ITaskResponse taskResponse)
        {
            // Done means a SynthesisTaskResponseData with a non-empty file address; state is not
            // read.
            if (taskResponse != null && taskResponse is SynthesisTaskResponseData &&
                !string.IsNullOrEmpty((taskResponse as SynthesisTaskResponseData).file))
            {
                return true;
            }
            return false;
        }

        protected override async Task<SpeechSynthesisResultArgs> ConverterFailed(ResultArgsBase resultArgsBase)
        {
            return new SpeechSynthesisResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = string.Empty
            };
        }

        protected override async Task<string> CreateTask(SpeechSynthesisRequestArgs args)
        {
            try
            {
                // Text goes through the constructor and the other settings are copied field by
                // field. The request's own defaults are therefore always replaced by the args
                // values, which default to the same xiaoyun voice, volume 50, mp3 and 16000.
                var requestArgs = new SpeechSynthesisRequest(args.Text)
                {
                    voice = args.Voice,
                    volume = args.Volume,
                    format = args.Format,
                    sample_rate = args.SampleRate,
                    speech_rate = args.SpeechRate,
                    pitch_rate = args.PitchRate,
                    filename = args.Filename
                };

                var response = await IntelligentVoiceServer.AudioSynthesis(ApiToken, requestArgs);
                // A 200 body yields the task id; a null reply or any other status leaves a reason
                // in message and ends with an empty id.
                if (response != null && response.status == 200)
                {
                    var taskInfo =
                        JsonConvert.DeserializeObject<SpeechSynthesisResponseData>(response.data.ToString());
                    if (taskInfo != null)
                    {
                        return taskInfo.task_id;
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
            catch (WebException webException)
            {
                // Only a timeout sets netError; every exception is logged and the method returns
                // an empty id.
                if (webException.Status == WebExceptionStatus.Timeout)
                {
                    netError = true;
                }
                LogHelper.Log.e(webException.ToString());
            }
            catch (Exception exception)
            {
                LogHelper.Log.e(exception.ToString());
            }
            return string.Empty;
        }

        protected override async Task<int> GetProgress(ITaskResponse taskResponse)
        {
            // Server-reported progress; a null or differently typed response makes the cast yield
            // null, so reading progress throws NullReferenceException.
            return (taskResponse as SynthesisTaskResponseData).progress;
        }

        protected override async Task<ITaskResponse> GetTaskResult(string taskId)
        {
            // No query is made for the empty id that CreateTask returns on failure.
            if (string.IsNullOrEmpty(taskId))
            {
                return null;
            }
            try
            {
                var response = await IntelligentVoiceServer.AudioSynthesisTask(ApiToken, taskId);
                // Same reply handling as CreateTask, except the data is parsed as
                // SynthesisTaskResponseData and a failure returns null.
                if (response != null && response.status == 200)
                {
                    var taskInfo =
                        JsonConvert.DeserializeObject<SynthesisTaskResponseData>(response.data.ToString());
                    if (taskInfo != null)
                    {
                        return taskInfo;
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
                        message = "query task result empty";
                    }
                }
            }
            catch (WebException webException)
            {
                if (webException.Status == WebExceptionStatus.Timeout)
                {
                    netError = true;
                }
                LogHelper.Log.e(webException.ToString());
            }
            catch (Exception exception)
            {
                LogHelper.Log.e(exception.ToString());
            }
            return null;
        }

    }
}
