/*
 * Drives one conversion as a fixed sequence of steps that subclasses supply. It validates the
 * request, creates a remote task, polls it once a second until it ends, and then builds the final
 * result. Progress from each successful poll goes to ProgressCallback, and the finished result
 * goes to CompletedCallback, except when validation fails. The protected fields are state shared
 * with subclass steps, and isCancel and message are reset at the start of each call.
 */
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// Service基类
    /// </summary>
    public abstract class ServiceBase<RequestArgs, ResultArgs> : IService<RequestArgs, ResultArgs>
        where ResultArgs : IResultArgs
    {
        /// <summary>
        /// Set by Cancel; the polling loop checks it before each query, so a cancel takes effect
        /// within about one poll interval.
        /// </summary>
        protected bool isCancel;

        protected bool isConverting;

        /// <summary>
        /// Read only after polling: when true, a run that neither succeeded nor had a negative task
        /// state ends as InternetError.
        /// </summary>
        protected bool netError;

        /// <summary>
        /// Text copied into the result's Message. The empty-task-id path reports whatever it holds,
        /// so CreateTask can leave a reason here.
        /// </summary>
        protected string message;

        public string ApiToken { get; set; }

        public virtual System.Action<IService<RequestArgs, ResultArgs>, ResultArgs> CompletedCallback { get; set; }

        public virtual System.Action<IService<RequestArgs, ResultArgs>, int> ProgressCallback { get; set; }

        public virtual void Cancel()
        {
            isCancel = true;
        }

        public virtual async Task<ResultArgs> DoConvertAsync(RequestArgs args, string apiToken = "")
        {
            isCancel = false;
            message = string.Empty;
            LogHelper.Log.i("Begin Convert...");

            // An empty apiToken keeps the previously set ApiToken, so a token assigned once is
            // reused across calls.
            if (!string.IsNullOrEmpty(apiToken))
                ApiToken = apiToken;

            ResultArgs result;
            if (await CheckRequestArgs(args))
            {
                isConverting = true;
                var taskId = await CreateTask(args);
                LogHelper.Log.i("Get taskId :" + taskId);

                // A null or empty task id ends the run as Failed without any polling.
                if (string.IsNullOrEmpty(taskId))
                {
                    var resultArgsBase = new ResultArgsBase
                    {
                        ResultStatue = ResultStatue.Failed,
                        Message = message,
                    };
                    result = await ConverterFailed(resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                    isConverting = false;
                    return result;
                }

                //check task result
                var state = 4;
                ITaskResponse taskResult = null;
                var failedQueryCount = 0;
                // Polling runs on a pool thread. Each iteration sleeps a full second after its
                // query, including the last one, so a finished task still costs one extra second.
                await Task.Run(async () =>
                {
                    // Keeps polling while state is 0 or above 1 (the starting 4 means not yet
                    // queried). It stops at 1, at any negative value, on cancel, or after six null
                    // replies. Example: replies 0, 0, 1 end polling after three queries, while six
                    // null replies leave state at 4.
                    while ((state > 1 || state == 0) && !isCancel && failedQueryCount < 6)
                    {
                        taskResult = await GetTaskResult(taskId);
                        if (taskResult != null)
                        {
                            state = taskResult.state;
                            ProgressCallback?.Invoke(this, await GetProgress(taskResult));
                        }
                        else
                        {
                            // Only null replies are counted, and the count is never reset, so six
                            // failures in total end polling even if good replies came between
                            // them.
                            LogHelper.Log.i($"Query filed count :{++failedQueryCount}");
                        }

                        System.Threading.Thread.Sleep(1000);
                    }
                });

                LogHelper.Log.i("Completed Convert.");

                // Success needs state 1 and also CheckResult's approval of the last task response.
                var resultOutput = state == 1;

                //filter output url
                if (resultOutput)
                {
                    resultOutput = await CheckResult(taskResult);
                }

                if (resultOutput)
                {
                    message = "success";
                    var resultArgsBase = new ResultArgsBase
                    {
                        ResultStatue = ResultStatue.Success,
                        Message = message,
                    };
                    result = await AfterConverter(taskResult, resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                }
                else if (state < 0)
                { //failed result
                    message = "task failed";
                    var resultArgsBase = new ResultArgsBase
                    {
                        ResultStatue = ResultStatue.TaskFiled,
                        Message = message,
                    };
                    result = await ConverterFailed(resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                }
                else if (netError)
                { //failed result
                    message = "net error";
                    var resultArgsBase = new ResultArgsBase
                    {
                        ResultStatue = ResultStatue.InternetError,
                        Message = message,
                    };
                    result = await ConverterFailed(resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                }
                else
                {
                    // Without netError, this branch covers cancellation, six failed queries
                    // (message "state:4") and a state-1 response that CheckResult rejected
                    // (message "state:1").
                    message = isCancel ? "do cancel" : $"result empty, state:{state}";
                    var resultArgsBase = new ResultArgsBase
                    {
                        ResultStatue = ResultStatue.Failed,
                        Message = message,
                    };
                    result = await ConverterFailed(resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                }

                isConverting = false;
            }
            else
            {
                // A validation failure returns a ParamError result without calling
                // CompletedCallback, so only the return value carries it.
                message = "param error";
                var resultArgsBase = new ResultArgsBase
                {
                    ResultStatue = ResultStatue.ParamError,
                    Message = message,
                };
                result = await ConverterFailed(resultArgsBase);
            }

            return result;
        }

        protected abstract Task<bool> CheckRequestArgs(RequestArgs args);

        protected abstract Task<string> CreateTask(RequestArgs args);

        protected abstract Task<ITaskResponse> GetTaskResult(string taskId);

        protected abstract Task<bool> CheckResult(ITaskResponse taskResponse);

        protected abstract Task<ResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase);

        protected abstract Task<ResultArgs> ConverterFailed(ResultArgsBase resultArgsBase);

        protected abstract Task<int> GetProgress(ITaskResponse taskResponse);
    }
}
