using System.Collections.Generic;
using System.Threading.Tasks;
using Xunit;
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Base.Tests
{
    /// <summary>The create-task / poll / result template that the cloud services (002) derive from.</summary>
    public class ServiceBaseTests
    {
        class TaskReply : ITaskResponse
        {
            public int state { get; set; }
            public int progress { get; set; }
            public string task_id { get; set; }
        }

        /// <summary>A service whose server replies come from a script.</summary>
        class ScriptedService : ServiceBase<string, ResultArgsBase>
        {
            public Queue<TaskReply> Replies = new Queue<TaskReply>();
            public string TaskId = "t1";
            public List<int> Progress = new List<int>();

            public ScriptedService() { ProgressCallback = (s, p) => Progress.Add(p); }

            protected override Task<bool> CheckRequestArgs(string args) => Task.FromResult(!string.IsNullOrEmpty(args));
            protected override Task<string> CreateTask(string args) => Task.FromResult(TaskId);
            protected override Task<ITaskResponse> GetTaskResult(string taskId) =>
                Task.FromResult<ITaskResponse>(Replies.Count > 0 ? Replies.Dequeue() : null);
            protected override Task<bool> CheckResult(ITaskResponse taskResponse) => Task.FromResult(true);
            protected override Task<ResultArgsBase> AfterConverter(ITaskResponse taskResponse, ResultArgsBase r) => Task.FromResult(r);
            protected override Task<ResultArgsBase> ConverterFailed(ResultArgsBase r) => Task.FromResult(r);
            protected override Task<int> GetProgress(ITaskResponse taskResponse) => Task.FromResult(taskResponse.progress);
        }

        [Fact]
        public async Task PollsUntilTheTaskIsDone()
        {
            var service = new ScriptedService();
            service.Replies.Enqueue(new TaskReply { state = 2, progress = 40 });
            service.Replies.Enqueue(new TaskReply { state = 1, progress = 100 });
            ResultArgsBase completed = null;
            service.CompletedCallback = (s, r) => completed = r;

            var result = await service.DoConvertAsync("input");

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            Assert.Same(result, completed);
            Assert.Equal(new[] { 40, 100 }, service.Progress);
        }

        [Fact]
        public async Task FailureOutcomes()
        {
            var failed = new ScriptedService();
            failed.Replies.Enqueue(new TaskReply { state = -1 });
            Assert.Equal(ResultStatue.TaskFiled, (await failed.DoConvertAsync("input")).ResultStatue);

            var noTask = new ScriptedService { TaskId = "" };
            Assert.Equal(ResultStatue.Failed, (await noTask.DoConvertAsync("input")).ResultStatue);

            var badArgs = new ScriptedService();
            var called = false;
            badArgs.CompletedCallback = (s, r) => called = true;
            Assert.Equal(ResultStatue.ParamError, (await badArgs.DoConvertAsync("")).ResultStatue);
            Assert.False(called);
        }
    }
}
