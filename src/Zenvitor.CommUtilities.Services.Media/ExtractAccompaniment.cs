/*
 * Runs an audio-separation job for a local file against the media service by filling in the hooks
 * of ServiceBase. CheckRequestArgs rejects a missing file or one over 100 MiB. CreateTask sends
 * the path to the service in a multipart form and yields a task id, and GetTaskResult turns that
 * id into an AccompanimentTaskResponse, which CheckResult, GetProgress and AfterConverter then
 * read. Progress is not taken from the server but simulated in the setProgress field, which
 * CheckRequestArgs resets. Failures set the base-class fields message and netError instead of
 * throwing, except in the request check.
 */
using Zenvitor.CommUtilities.Services.Base;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Input for one extraction; only FilePath is carried, and CreateTask passes it on as the
    /// request's file entry.
    /// </summary>
    public class ExtractAccompanimentRequestArgs
    {
        /// <summary>
        /// 文件路径
        /// </summary>
        public string FilePath { get; set; }

        public ExtractAccompanimentRequestArgs(string filePath)
        {
            FilePath = filePath;
        }
    }


    /// <summary>
    /// Outcome built by AfterConverter or ConverterFailed; ResultDetiels holds the server's output
    /// file list, or null on failure.
    /// </summary>
    public class ExtractAccompanimentResultArgs : EventArgs, IResultArgs
    {
        public ResultStatue ResultStatue { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// 结果
        /// </summary>
        public List<AudioInfo> ResultDetiels { get; set; }
    }

    public class ExtractAccompaniment : ServiceBase<ExtractAccompanimentRequestArgs, ExtractAccompanimentResultArgs>
    {
        /// <summary>
        /// Simulated progress fraction, kept between 0.1 and 0.95; CheckRequestArgs resets it and
        /// GetProgress advances it.
        /// </summary>
        private double setProgress = 0.1;
        private Random random = new Random();

        public override Action<IService<ExtractAccompanimentRequestArgs, ExtractAccompanimentResultArgs>, ExtractAccompanimentResultArgs> CompletedCallback
        {
            get => base.CompletedCallback;
            set => base.CompletedCallback = value;
        }

        public override Action<IService<ExtractAccompanimentRequestArgs, ExtractAccompanimentResultArgs>, int> ProgressCallback
        {
            get => base.ProgressCallback;
            set => base.ProgressCallback = value;
        }

        public override async Task<ExtractAccompanimentResultArgs> DoConvertAsync(ExtractAccompanimentRequestArgs args, string apiToken = "")
        {
            return await base.DoConvertAsync(args, apiToken);
        }

        protected override async Task<bool> CheckRequestArgs(ExtractAccompanimentRequestArgs args)
        {
            // Restart the estimate at 10 percent for each checked request; otherwise a second run
            // on the same instance would begin at the previous run's value, possibly already 0.95.
            setProgress = 0.1;

            if (File.Exists(args.FilePath))
            {
                // The file is opened only to read its length and is closed on both branches; a
                // file that exists but cannot be opened for reading throws here.
                FileStream stream = File.Open(args.FilePath, FileMode.Open, FileAccess.Read);
                // The limit is 1024*1024*100 = 104,857,600 bytes; a file of exactly that size
                // passes, and one byte more throws.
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
                // A path that does not exist, including a null or empty path, lands here with the
                // message "file empty.".
                LogHelper.Log.e("file empty.");
                throw new Exception("file empty.");
            }

            return true;
        }

        protected override async Task<string> CreateTask(ExtractAccompanimentRequestArgs args)
        {
            // Only file is set, so format keeps its default of mp3.
            var fileRequest = new AccompanimentFileRequest
            {
                file = args.FilePath,
            };

            return await CreateTaskByFile(fileRequest);
        }

        protected override async Task<ITaskResponse> GetTaskResult(string taskId)
        {
            // An empty id is what CreateTaskByFile returns on failure, so no request is made for
            // it.
            if (string.IsNullOrEmpty(taskId))
                return null;

            try
            {
                var response = await MediaServer.ExtractAccompanimentTask(ApiToken, taskId);

                // The body must report status 200; data is turned back into text and parsed as
                // AccompanimentTaskResponse. If parsing yields null, control falls through to
                // return null without setting message.
                if (response != null && response.status == 200)
                {
                    var responseData = JsonConvert.DeserializeObject<AccompanimentTaskResponse>(response.data.ToString());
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
                LogHelper.Log.e(e.ToString());
            }

            return null;
        }

        protected override async Task<bool> CheckResult(ITaskResponse taskResponse)
        {
            // Success needs state 1 and a non-null file list, and an empty list still counts;
            // state 2 (running) or 0 (failed) gives false.
            if (taskResponse is AccompanimentTaskResponse result && result.state == 1 && result.files != null)
            {
                return true;
            }

            return false;
        }

        protected override async Task<ExtractAccompanimentResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase)
        {
            // Report 100 explicitly, since GetProgress never goes above 95.
            ProgressCallback?.Invoke(this, Convert.ToInt32(100));

            // ResultDetiels takes the response's files, or null if taskResponse is not an
            // AccompanimentTaskResponse; status and message pass through from resultArgsBase.
            return new ExtractAccompanimentResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = (taskResponse as AccompanimentTaskResponse)?.files
            };
        }

        protected override async Task<ExtractAccompanimentResultArgs> ConverterFailed(ResultArgsBase resultArgsBase)
        {
            return new ExtractAccompanimentResultArgs()
            {
                ResultStatue = resultArgsBase.ResultStatue,
                Message = resultArgsBase.Message,
                ResultDetiels = null
            };
        }

        protected override async Task<int> GetProgress(ITaskResponse taskResponse)
        {
            // Next(1, 3) returns 1 or 2, so each call adds 0.01 or 0.02. Starting from 0.1, the
            // 0.95 cap is reached after 43 to 85 calls, and the fraction is truncated to a whole
            // percent. The taskResponse argument is not read.
            var rand = random.Next(1, 3);
            setProgress += rand / 100.0;
            setProgress = setProgress > 0.95 ? 0.95 : setProgress;
            return (int) (setProgress * 100);
        }


        /// <summary>
        /// Returns the task id, or an empty string on any failure. When the reply is null or not
        /// 200, the reason goes into message: a failed HTTP call makes MediaServer return null,
        /// which gives "create task result empty".
        /// </summary>
        internal async Task<string> CreateTaskByFile(AccompanimentFileRequest accompanimentFileRequest)
        {
            try
            {
                var response = await MediaServer.ExtractAccompanimentByFile(ApiToken, accompanimentFileRequest);
                if (response != null && response.status == 200)
                {
                    var responseData = JsonConvert.DeserializeObject<AccompanimentResponseData>(response.data.ToString());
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
