/*
 * Runs a remote task to its end for any pair of request and result types. DoConvertAsync checks
 * the request with CheckRequestArgs, gets a task id from CreateTask, then polls GetTaskResult once
 * a second on a pool thread and passes each GetProgress value to ProgressCallback. When polling
 * stops, the last state is mapped to a status, and the subclass builds the result with
 * AfterConverter on success or ConverterFailed on any failure. The protected fields isCancel,
 * netError and message are shared with subclasses, which can set message and netError while
 * creating or querying a task so the base class can choose the failure text and status.
 */
using Zenvitor.CommUtilities.Services.Base;
using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// Template for remote tasks: validate the request, create a task, poll until it ends, then map
    /// the final state to a result.
    /// </summary>
    public abstract class RecCloudTaskServiceBase<RequestArgs, ResultArgs> : IService<RequestArgs, ResultArgs>
         where ResultArgs : ResultArgsBase
    {
        /// <summary>
        /// Set by Cancel and cleared at the start of each run; the loop reads it only in its
        /// condition, so a cancel takes effect after the query in progress and its one-second wait.
        /// </summary>
        protected bool isCancel = false;
        protected bool isConverting = false;
        /// <summary>
        /// DoConvertAsync does not reset this flag; it is read only when the final state is neither
        /// an accepted Success nor negative, and there it wins over the cancel and empty-result
        /// messages.
        /// </summary>
        protected bool netError = false;
        /// <summary>
        /// Cleared at the start of each run, so a failure text shown to the caller comes from a
        /// subclass step of this run or from the base class branch that ends it.
        /// </summary>
        protected string message;

        /// <summary>
        /// Replaced only when DoConvertAsync gets a non-empty token; otherwise the token set
        /// earlier is kept.
        /// </summary>
        public string ApiToken { get; set; }
        public virtual Action<IService<RequestArgs, ResultArgs>, ResultArgs> CompletedCallback { get; set; }
        public virtual Action<IService<RequestArgs, ResultArgs>, int> ProgressCallback { get; set; }

        public virtual void Cancel()
        {
            isCancel = true;
        }

        /// <summary>
        /// On the success, failure and timeout paths CompletedCallback fires exactly once. On a
        /// parameter error the result is returned without invoking the callback.
        /// </summary>
        public virtual async Task<ResultArgs> DoConvertAsync(RequestArgs args, string apiToken = "")
        {
            string taskId;
            ITaskResponse taskResult;
            ResultArgs result;

            int state;
            // Local to each call, so every run may fail up to six queries before polling stops.
            int failedQueryCount = 0;

            // Reset here so a Cancel from an earlier run does not stop this one; a Cancel made
            // before this line is therefore lost.
            isCancel = false;
            message = string.Empty;
            LogHelper.Log.i("Begin Convert...");
            if (!string.IsNullOrEmpty(apiToken))
            {
                ApiToken = apiToken;
            }
            // When this returns false no task is created and the parameter error branch at the end
            // runs.
            if (await CheckRequestArgs(args))
            {
                isConverting = true;
                taskId = await CreateTask(args);
                LogHelper.Log.i("Get taskId :" + taskId);
                // An empty or null id means the subclass could not create the task; its message is
                // passed on with Failed status and no polling happens.
                if (string.IsNullOrEmpty(taskId))
                {
                    ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = RecCloudResultStatue.Failed, Message = message };
                    result = await ConverterFailed(resultArgsBase);
                    CompletedCallback?.Invoke(this, result);
                }
                else
                {
                    // State changes only when a query returns a response, so taskResult stays null
                    // until one does.
                    state = (int)RecognitionStatueType.Processing;
                    taskResult = null;

                    await Task.Run(async () =>
                    {
                        // Keeps polling while the state is above Completed or equals Waiting. It
                        // stops on cancel or after 6 failed queries, which are counted in total,
                        // not in a row.
                        while ((state > (int)RecognitionStatueType.Completed || state == (int)RecognitionStatueType.Waiting) && !isCancel && failedQueryCount < 6)
                        {
                            taskResult = await GetTaskResult(taskId);

                            if (taskResult != null)
                            {
                                state = taskResult.state;
                                // This runs inside Task.Run, so ProgressCallback handlers may be
                                // invoked on a thread pool thread.
                                ProgressCallback?.Invoke(this, await GetProgress(taskResult));
                            }
                            else
                            {
                                LogHelper.Log.i($"Query filed count :{++failedQueryCount}");
                            }

                            // Wait one second between polls; Thread.Sleep blocks the pool thread
                            // that Task.Run provided, not the caller.
                            System.Threading.Thread.Sleep(1000);
                        }
                    });

                    LogHelper.Log.i("Completed Convert.");
                    var success = state == (int)RecognitionStatueType.Success;
                    if (success)
                    {
                        // A Success state is only accepted when the response also carries a
                        // result.
                        success = await CheckResult(taskResult);
                    }

                    // Reached only when the state is Success and CheckResult accepted the last
                    // response; a Success state without a result falls through to the branches
                    // below.
                    if (success)
                    {
                        message = "success";
                        ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = RecCloudResultStatue.Success, Message = message };
                        result = await AfterConverter(taskResult, resultArgsBase);
                        CompletedCallback?.Invoke(this, result);
                    }
                    else if (state < 0)
                    {
                        // Negative states are task errors; TaskErrorNoSpeech maps to Empty,
                        // TaskErrorSpeechTimeout to Timeout, and every other negative value to
                        // TaskFiled.
                        message = "task failed";
                        RecCloudResultStatue recCloudResultStatue = RecCloudResultStatue.TaskFiled;
                        switch (state)
                        {
                            case (int)RecognitionStatueType.TaskErrorNoSpeech:
                                recCloudResultStatue = RecCloudResultStatue.Empty;
                                break;
                            case (int)RecognitionStatueType.TaskErrorSpeechTimeout:
                                recCloudResultStatue = RecCloudResultStatue.Timeout;
                                break;
                            default:
                                break;
                        }
                        ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = recCloudResultStatue, Message = message };
                        result = await ConverterFailed(resultArgsBase);
                        CompletedCallback?.Invoke(this, result);
                    }
                    else if (netError)
                    {
                        // Tested after the negative state branch, so a task error is reported as
                        // such even when netError was set.
                        message = "net error";
                        ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = RecCloudResultStatue.InternetError, Message = message };
                        result = await ConverterFailed(resultArgsBase);
                        CompletedCallback?.Invoke(this, result);
                    }
                    else
                    {
                        // Without an accepted success, task error or network error, the loop ended
                        // by cancel, by six failed queries, or by a state that stopped the loop
                        // without being Success; the last state goes into the message.
                        if (isCancel)
                        {
                            message = "do cancel";
                        }
                        else
                        {
                            message = $"result empty, state:{state}";
                        }

                        ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = RecCloudResultStatue.Failed, Message = message };
                        result = await ConverterFailed(resultArgsBase);
                        CompletedCallback?.Invoke(this, result);
                    }
                }
                // Cleared after the result has been built and CompletedCallback invoked.
                isConverting = false;
            }
            else
            {
                message = "param error";
                ResultArgsBase resultArgsBase = new ResultArgsBase() { ResultStatue = RecCloudResultStatue.ParamError, Message = message };
                // The subclass still builds the returned result, with ParamError status.
                result = await ConverterFailed(resultArgsBase);
            }
            return result;
        }

        /// <summary>
        /// False leads to ParamError; an exception thrown here is not caught by DoConvertAsync.
        /// </summary>
        protected abstract Task<bool> CheckRequestArgs(RequestArgs args);
        /// <summary>
        /// Should return the remote task id, or an empty value to have the run reported as Failed
        /// with the current message.
        /// </summary>
        protected abstract Task<string> CreateTask(RequestArgs args);
        /// <summary>
        /// Called once per poll; returning null counts one failed query and leaves state unchanged.
        /// </summary>
        protected abstract Task<ITaskResponse> GetTaskResult(string taskId);
        /// <summary>
        /// Called only when the final state is Success; false makes the run end in one of the
        /// failure branches.
        /// </summary>
        protected abstract Task<bool> CheckResult(ITaskResponse taskResponse);
        /// <summary>
        /// Builds the success result from the last response and a base result carrying Success
        /// status and message.
        /// </summary>
        protected abstract Task<ResultArgs> AfterConverter(ITaskResponse taskResponse, ResultArgsBase resultArgsBase);
        /// <summary>
        /// Builds every failure result, including the parameter error one, from the status and
        /// message it is given.
        /// </summary>
        protected abstract Task<ResultArgs> ConverterFailed(ResultArgsBase resultArgsBase);
        /// <summary>
        /// Called after each answered query; its value goes straight to ProgressCallback.
        /// </summary>
        protected abstract Task<int> GetProgress(ITaskResponse taskResponse);
    }
}
