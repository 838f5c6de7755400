using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;
using Microsoft.Win32.TaskScheduler;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// The Windows scheduled tasks that start the program (hidden, "/autoStart") on the days and
    /// at the time of a scheduled recording, so that it runs even when the program was closed.
    /// </summary>
    static class ScheduleTaskOperate
    {
        private static ILog log = LogManager.GetLogger(typeof(ScheduleTaskOperate));

        /// <summary>The tasks of this program are named by ScheduleTask.WindowTaskName with this start.</summary>
        private const string TaskNamePrefix = "PrivevelRecordingTask-";

        /// <param name="daysOn">the weekdays, 0 for Sunday as DayOfWeek</param>
        public static bool CreateTask(string taskName, DateTime startTime, List<int> daysOn)
        {
            try
            {
                using (var taskService = new TaskService())
                {
                    var td = taskService.NewTask();
                    td.RegistrationInfo.Description = "Scheduled recording";
                    td.RegistrationInfo.Author = "Zenvitor company";
                    td.Triggers.Add(CreateTrigger(startTime, daysOn));
                    td.Actions.Add(new ExecAction(Assembly.GetExecutingAssembly().Location, "/autoStart", null));
                    taskService.RootFolder.RegisterTaskDefinition(taskName, td);
                    return true;
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to create task {0}, {1}.", taskName, e.Message);
                return false;
            }
        }

        /// <summary>A minute before startTime: once for a one-off task (no days), else weekly on daysOn.</summary>
        internal static Trigger CreateTrigger(DateTime startTime, List<int> daysOn)
        {
            DaysOfTheWeek days = 0;
            foreach (var day in daysOn)
                days |= (DaysOfTheWeek)(1 << day);
            Trigger trigger = daysOn.Count == 0 ? new TimeTrigger() : (Trigger)new WeeklyTrigger(days);
            trigger.StartBoundary = startTime.AddMinutes(-1);
            return trigger;
        }

        public static bool EnableTask(string taskName)
        {
            return SetEnabled(taskName, true);
        }

        public static bool DisableTask(string taskName)
        {
            return SetEnabled(taskName, false);
        }

        public static bool DeleteTask(string taskName)
        {
            try
            {
                using (var taskService = new TaskService())
                    taskService.RootFolder.DeleteTask(taskName, false);
                return true;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to delete task {0}, {1}.", taskName, e.Message);
                return false;
            }
        }

        /// <summary>Deletes this program's tasks that are not in the schedule any more.</summary>
        public static void DeleteAllNotInTasks(List<string> taskNames)
        {
            try
            {
                using (var taskService = new TaskService())
                {
                    foreach (var task in taskService.RootFolder.Tasks.Where(t => t.Name.StartsWith(TaskNamePrefix) && !taskNames.Contains(t.Name)).ToList())
                        taskService.RootFolder.DeleteTask(task.Name, false);
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to delete tasks, {0}.", e.Message);
            }
        }

        private static bool SetEnabled(string taskName, bool enabled)
        {
            try
            {
                using (var taskService = new TaskService())
                {
                    var task = taskService.GetTask(taskName);
                    if (task == null)
                        return false;
                    task.Enabled = enabled;
                    return true;
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to set task {0} to {1}, {2}.", taskName, enabled, e.Message);
                return false;
            }
        }
    }

    /// <summary>The webcam overlay shapes (AppSettings.PreviewWebcamShape): 0 a circle, 1 a rectangle.</summary>
    static class HighLightWebcamModel
    {
        public enum WebcameFrameTypes
        {
            typeEllipse,
            typeRectangle,
        }
    }
}
