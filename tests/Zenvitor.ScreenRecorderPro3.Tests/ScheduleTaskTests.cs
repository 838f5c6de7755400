using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Linq;
using System.Threading;
using Microsoft.Win32.TaskScheduler;
using Xunit;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>Scheduled recordings: start time, next run, the XML file and overlapping tasks.</summary>
    [Collection("AppSettings")]
    public class ScheduleTaskTests
    {
        [Fact]
        public void OneOffTaskStartsInItsTwoSecondWindow()
        {
            var start = new DateTime(2030, 5, 6, 10, 0, 0);
            var task = new ScheduleTask { Name = "t", StartTime = start };
            Assert.False(task.IsStartTime(start.AddSeconds(-1)));
            Assert.True(task.IsStartTime(start));
            Assert.True(task.IsStartTime(start.AddSeconds(1.5)));
            Assert.False(task.IsStartTime(start.AddSeconds(2)));
        }

        [Fact]
        public void OnlyWaitingTasksStart()
        {
            var start = new DateTime(2030, 5, 6, 10, 0, 0);
            var task = new ScheduleTask { Name = "t", StartTime = start };
            task.Suspend();
            Assert.Equal(ScheduleTask.TaskStatus.Pending, task.Status);
            Assert.False(task.IsStartTime(start));
            task.Resume();
            Assert.Equal(ScheduleTask.TaskStatus.Waiting, task.Status);
            Assert.True(task.IsStartTime(start));
        }

        [Fact]
        public void DailyTaskStartsOnItsDaysAtItsTime()
        {
            var task = new ScheduleTask { Name = "d", StartTime = new DateTime(2000, 1, 1, 9, 30, 0), Daily = true };
            task.DaysOn.Add((int)DayOfWeek.Monday);
            var monday = new DateTime(2030, 5, 6, 9, 30, 0);
            Assert.Equal(DayOfWeek.Monday, monday.DayOfWeek);
            Assert.True(task.IsStartTime(monday));
            Assert.False(task.IsStartTime(monday.AddDays(1)));
        }

        [Fact]
        public void NextRunOfADailyTaskIsItsNextDay()
        {
            var now = DateTime.Now;
            var task = new ScheduleTask { Name = "d", StartTime = now.AddHours(-1), Daily = true };
            // Only tomorrow's weekday: the next run is tomorrow at the task's time.
            task.DaysOn.Add((int)now.AddDays(1).DayOfWeek);
            DateTime next = task.ActualStartTime;
            Assert.Equal(now.AddDays(1).Date, next.Date);
            Assert.Equal(task.StartTime.TimeOfDay.Hours, next.Hour);
            Assert.Equal(task.StartTime.TimeOfDay.Minutes, next.Minute);
            Assert.False(task.IsOutdate);
        }

        [Fact]
        public void OneOffTaskInThePastIsOutdated()
        {
            var task = new ScheduleTask { Name = "o", StartTime = DateTime.Now.AddMinutes(-5) };
            Assert.True(task.IsOutdate);
            Assert.Equal(task.StartTime, task.ActualStartTime);
        }

        [Fact]
        public void OneOffTaskGetsATriggerThatFiresOnce()
        {
            // The Windows task that starts the program a minute before the recording (CreateTask).
            var start = new DateTime(2030, 5, 6, 10, 0, 0);
            var once = ScheduleTaskOperate.CreateTrigger(start, new List<int>());
            Assert.IsType<TimeTrigger>(once);
            Assert.Equal(start.AddMinutes(-1), once.StartBoundary);
            var weekly = Assert.IsType<WeeklyTrigger>(ScheduleTaskOperate.CreateTrigger(start, new List<int> { 1, 3 }));
            Assert.Equal(DaysOfTheWeek.Monday | DaysOfTheWeek.Wednesday, weekly.DaysOfWeek);
        }

        [Fact]
        public void SavedTasksLoadAtStartWithoutTheOutdatedOnes()
        {
            // App.OnStartup starts the schedule with ScheduleTaskManager.Initialize.
            string file = Path.Combine(AppSettings.UserAppDataDir, "ScheduleTasks.xml");
            Directory.CreateDirectory(AppSettings.UserAppDataDir);
            string saved = File.Exists(file) ? File.ReadAllText(file) : null;
            try
            {
                ScheduleTaskIO.SaveTaskListToXml(new List<ScheduleTask>
                {
                    new ScheduleTask { Name = "Later", StartTime = DateTime.Now.AddHours(1), Duration = 60 },
                    new ScheduleTask { Name = "Past", StartTime = DateTime.Now.AddHours(-1), Duration = 60 },
                });
                ScheduleTaskManager.Initialize();
                for (int i = 0; i < 100 && !ScheduleTaskManager.HasTask(); i++)
                    Thread.Sleep(50);
                Assert.Equal(new[] { "Later" }, ScheduleTaskManager.TaskListArray.Select(t => t.Name));
            }
            finally
            {
                ScheduleTaskManager.UnInitialize();
                if (saved == null) File.Delete(file); else File.WriteAllText(file, saved);
            }
        }

        [Fact]
        public void StatusChangeOfALoadedTaskRefreshesTheTaskList()
        {
            // The schedule dialog re-reads the list's status on TaskListStatusChanged.
            string file = Path.Combine(AppSettings.UserAppDataDir, "ScheduleTasks.xml");
            Directory.CreateDirectory(AppSettings.UserAppDataDir);
            string saved = File.Exists(file) ? File.ReadAllText(file) : null;
            int raised = 0;
            System.Action onChanged = () => raised++;
            try
            {
                ScheduleTaskIO.SaveTaskListToXml(new List<ScheduleTask>
                {
                    new ScheduleTask { Name = "Later", StartTime = DateTime.Now.AddHours(1), Duration = 60 },
                });
                ScheduleTaskManager.LoadTasks();
                ScheduleTaskManager.TaskListStatusChanged += onChanged;
                ScheduleTaskManager.TaskListArray.Single().Suspend();
                Assert.Equal(1, raised);
            }
            finally
            {
                ScheduleTaskManager.TaskListStatusChanged -= onChanged;
                if (saved == null) File.Delete(file); else File.WriteAllText(file, saved);
            }
        }

        [Fact]
        public void CopyDataTakesEverySetting()
        {
            var task = new ScheduleTask
            {
                Name = "src", StartTime = new DateTime(2030, 1, 2, 3, 4, 5), Duration = 77, Daily = true, Repeat = true,
                RepeatStopCount = 4, CompletedAction = ScheduleTask.TaskCompletedAction.Shutdown, Webcam = "cam"
            };
            task.DaysOn.Add(2);
            var copy = new ScheduleTask();
            copy.CopyData(task);
            Assert.Equal("src", copy.Name);
            Assert.Equal(task.StartTime, copy.StartTime);
            Assert.Equal(77, copy.Duration);
            Assert.True(copy.Daily && copy.Repeat);
            Assert.Equal(4, copy.RepeatStopCount);
            Assert.Equal(ScheduleTask.TaskCompletedAction.Shutdown, copy.CompletedAction);
            Assert.Equal(new List<int> { 2 }, copy.DaysOn);
        }

        [Fact]
        public void TasksAreSavedToXmlAndReadBack()
        {
            string file = Path.Combine(AppSettings.UserAppDataDir, "ScheduleTasks.xml");
            Directory.CreateDirectory(AppSettings.UserAppDataDir);
            string saved = File.Exists(file) ? File.ReadAllText(file) : null;
            try
            {
                var once = new ScheduleTask
                {
                    Name = "Task <1> & more", StartTime = new DateTime(2030, 7, 8, 20, 15, 0), Duration = 600,
                    StopTimeType = ScheduleTask.TaskStopTimeType.StopTime, RegionMode = RecordModel.SupportedRegionMode.Custom,
                    Region = new Rectangle(10, 20, 640, 480), Webcam = "", CompletedAction = ScheduleTask.TaskCompletedAction.Sleep,
                    IsUseCamera = false, IsUseAudio = true, IsUseScreen = true
                };
                var daily = new ScheduleTask
                {
                    Name = "Daily", StartTime = new DateTime(2030, 7, 8, 6, 0, 0), Duration = 30, Daily = true,
                    Repeat = true, RepeatStopManually = false, RepeatStopCount = 3, Status = ScheduleTask.TaskStatus.Pending
                };
                daily.DaysOn.AddRange(new[] { 1, 3, 5 });

                ScheduleTaskIO.SaveTaskListToXml(new List<ScheduleTask> { once, daily });
                var read = ScheduleTaskIO.ReadTaskListFormXml();

                Assert.Equal(2, read.Count);
                Assert.Equal("Task <1> & more", read[0].Name);
                Assert.Equal(once.StartTime, read[0].StartTime);
                Assert.Equal(600, read[0].Duration);
                Assert.Equal(ScheduleTask.TaskStopTimeType.StopTime, read[0].StopTimeType);
                Assert.Equal(RecordModel.SupportedRegionMode.Custom, read[0].RegionMode);
                Assert.Equal(new Rectangle(10, 20, 640, 480), read[0].Region);
                Assert.Equal(ScheduleTask.TaskCompletedAction.Sleep, read[0].CompletedAction);
                Assert.False(read[0].Daily);
                Assert.False(read[0].Repeat);

                Assert.True(read[1].Daily);
                Assert.Equal(new List<int> { 1, 3, 5 }, read[1].DaysOn);
                Assert.True(read[1].Repeat);
                Assert.Equal(3, read[1].RepeatStopCount);
                Assert.Equal(ScheduleTask.TaskStatus.Pending, read[1].Status);
            }
            finally
            {
                if (saved == null) File.Delete(file); else File.WriteAllText(file, saved);
            }
        }

        [Fact]
        public void OverlappingTasksAreFound()
        {
            var other = new ScheduleTask { Name = "Other", StartTime = new DateTime(2030, 7, 8, 10, 0, 0), Duration = 600 };
            var names = new List<string>();

            int overlap = ScheduleTaskOverlapChecker.IsOverlapped(new List<ScheduleTask> { other },
                new DateTime(2030, 7, 8, 10, 5, 0), TimeSpan.FromMinutes(10), 1, false, new int[0], names);
            Assert.NotEqual(0, overlap);
            Assert.Contains("Other", names);

            names.Clear();
            int free = ScheduleTaskOverlapChecker.IsOverlapped(new List<ScheduleTask> { other },
                new DateTime(2030, 7, 8, 11, 0, 0), TimeSpan.FromMinutes(10), 1, false, new int[0], names);
            Assert.Equal(0, free);
            Assert.Empty(names);
        }

        [Fact]
        public void StoppedTasksNeverOverlap()
        {
            var other = new ScheduleTask { Name = "Other", StartTime = new DateTime(2030, 7, 8, 10, 0, 0), Duration = 600, Status = ScheduleTask.TaskStatus.Stopped };
            Assert.Equal(0, ScheduleTaskOverlapChecker.IsOverlapped(new List<ScheduleTask> { other },
                new DateTime(2030, 7, 8, 10, 5, 0), TimeSpan.FromMinutes(10), 1, false, new int[0], new List<string>()));
        }
    }
}
