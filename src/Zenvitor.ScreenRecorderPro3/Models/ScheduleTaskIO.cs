/*
 * Saves the scheduled recording tasks to ScheduleTasks.xml in the user app-data folder and loads
 * them back. The public save and read methods wrap private workers so any exception is logged, not
 * thrown. A read returns the tasks parsed before a failure, or an empty list when the file is
 * missing. Each task is one Task element holding scalar attributes, plus optional Repeat and Days
 * children. Text fields are HTML-encoded on write and decoded on read, and enums are stored as
 * integers. On reading, entries without a name, a parsable start time or a positive duration are
 * dropped, and missing fields get defaults.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Zenvitor.Utils.Record;
using log4net;
using System.Web;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    static class ScheduleTaskIO
    {
        /// <summary>
        /// Computed once when the type is first used, from AppSettings.UserAppDataDir at that
        /// moment.
        /// </summary>
        private static readonly string taskFilePath = Path.Combine(AppSettings.UserAppDataDir, "ScheduleTasks.xml");
        static ILog log = LogManager.GetLogger(typeof(ScheduleTaskIO));

        /// <summary>
        /// 把定时任务保存至xml
        /// </summary>
        /// <param name="tasks"></param>
        public static void SaveTaskListToXml(List<ScheduleTask> tasks)
        {
            try
            {
                InterSaveTaskListToXml(tasks);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while saving tasks, {0}.", e.Message);
            }
        }

        /// <summary>
        /// 从xml里读取定时任务
        /// </summary>
        public static List<ScheduleTask> ReadTaskListFormXml()
        {
            List<ScheduleTask> tasks = new List<ScheduleTask>();
            if (File.Exists(taskFilePath))
            {
                try
                {
                    InterReadTaskListFormXml(tasks);
                }
                catch (Exception e)
                {
                    log.ErrorFormat("Error while loading tasks, {0}.", e.Message);
                }
            }
            return tasks;
        }

        private static void InterSaveTaskListToXml(List<ScheduleTask> tasks)
        {
            // A null list leaves the file untouched, while an empty list writes an empty Tasks
            // root over it.
            if (tasks == null) return;
            XElement root = new XElement("Tasks");
            foreach (var task in tasks)
            {
                // StartTime uses the default DateTime.ToString and is read back with TryParse,
                // both in the current culture. Region is written for every mode but read back only
                // for Custom. Booleans are stored as "True" or "False".
                XElement taskEle = new XElement("Task",
                    new XAttribute("Name", HttpUtility.HtmlEncode(task.Name)),
                    new XAttribute("StartTime", task.StartTime.ToString()),
                    new XAttribute("Duration", task.Duration),
                    new XAttribute("StopType", (int)task.StopTimeType),
                    new XAttribute("RegionMode", (int)task.RegionMode),
                    new XAttribute("Region", string.Format("{0},{1},{2},{3}", task.Region.Left, task.Region.Top, task.Region.Width, task.Region.Height)),
                    new XAttribute("AudioInput", (int)task.AudioInput),
                    new XAttribute("Webcam", HttpUtility.HtmlEncode(task.Webcam)),
                    new XAttribute("ChosenScreen", HttpUtility.HtmlEncode(task.ChosenScreen ?? "")),
                    new XAttribute("CompletedAction", (int)task.CompletedAction),
                    new XAttribute("Status", (int)task.Status),
                    new XAttribute("IsUseScreen", task.IsUseScreen),
                    new XAttribute("IsUseAudio", task.IsUseAudio),
                    new XAttribute("IsUseCamera", task.IsUseCamera));
                // The Repeat child exists only for repeating tasks; on reading, its presence alone
                // sets Repeat.
                if (task.Repeat)
                {
                    XElement repeat = new XElement("Repeat",
                        new XAttribute("RepeatStopManually", task.RepeatStopManually),
                        new XAttribute("RepeatStopCount", task.RepeatStopCount));
                    taskEle.Add(repeat);
                }
                if (task.Daily)
                {
                    StringBuilder strBuilder = new StringBuilder();
                    // Days are joined with commas and the last comma is trimmed, e.g. [1, 3, 5]
                    // becomes "1,3,5".
                    foreach (var day in task.DaysOn)
                    {
                        strBuilder.Append(day.ToString());
                        strBuilder.Append(",");
                    }
                    XElement days = new XElement("Days", strBuilder.ToString().TrimEnd(','));
                    taskEle.Add(days);
                }
                root.Add(taskEle);
            }


            XDocument xdoc = new XDocument(new XDeclaration("1.0", "utf-8", "yes"));
            xdoc.Add(root);
            // Overwrites any existing file at the path.
            xdoc.Save(taskFilePath);
        }

        private static void InterReadTaskListFormXml(List<ScheduleTask> tasks)
        {
            var root = XElement.Load(taskFilePath);
            // Every child of the root counts as a task, whatever its element name.
            foreach (var taskEle in root.Elements())
            {
                var name = taskEle.Attribute("Name")?.Value;
                name = HttpUtility.HtmlDecode(name);
                if (string.IsNullOrEmpty(name))
                {
                    log.Warn("Task doesn't have a name, consider invalid.");
                    continue;
                }
                DateTime startTime;
                var startTimeStr = taskEle.Attribute("StartTime")?.Value;
                if (string.IsNullOrEmpty(startTimeStr) || !DateTime.TryParse(startTimeStr, out startTime))
                {
                    log.WarnFormat("Task {0} doesn't have a valid start time, consider invalid.", name);
                    continue;
                }
                // A missing or unparsable duration becomes 0, which the check below rejects.
                var duration = StringToInt(taskEle.Attribute("Duration")?.Value, 0);
                if (duration <= 0)
                {
                    log.WarnFormat("Task {0} doesn't have a valid duration, consider invalid.", name);
                    continue;
                }
                // Only a stored value equal to Manually gives Manually; any other value gives
                // AutoEnding. The other enums are cast from the stored integer as is, with 0 when
                // the attribute is missing.
                ScheduleTask task = new ScheduleTask
                {
                    Name = name,
                    StartTime = startTime,
                    Duration = duration,
                    StopTimeType = StringToInt(taskEle.Attribute("StopType")?.Value, 0) == (int)ScheduleTask.TaskStopTimeType.Manually
                    ? ScheduleTask.TaskStopTimeType.Manually :
                    ScheduleTask.TaskStopTimeType.AutoEnding,
                    RegionMode = (RecordModel.SupportedRegionMode)StringToInt(taskEle.Attribute("RegionMode")?.Value, 0),
                    AudioInput = (enumAudioInput)StringToInt(taskEle.Attribute("AudioInput")?.Value, 0),
                    ChosenScreen = HttpUtility.HtmlDecode(taskEle.Attribute("ChosenScreen")?.Value ?? ""),
                    Webcam = HttpUtility.HtmlDecode(taskEle.Attribute("Webcam")?.Value ?? ""),
                    CompletedAction = (ScheduleTask.TaskCompletedAction)StringToInt(taskEle.Attribute("CompletedAction")?.Value, 0),
                    Status = (ScheduleTask.TaskStatus)StringToInt(taskEle.Attribute("Status")?.Value, 0),


                };
                // Without the attribute, the flag is inferred from older fields. When present,
                // Convert.ToBoolean throws on text other than true or false, which ends the whole
                // read and leaves only the tasks already added.
                var isUseAudio = taskEle.Attribute("IsUseAudio")?.Value;
                if (isUseAudio == null)
                {
                    //兼容之前没录制声音的任务
                    task.IsUseAudio = task.AudioInput != enumAudioInput.El_None;
                }
                else
                {
                    task.IsUseAudio = Convert.ToBoolean(isUseAudio);
                }



                var isUseScreen = taskEle.Attribute("IsUseScreen")?.Value;
                if (isUseScreen == null)
                {
                    //兼容之前没选择录制屏幕的任务
                    task.IsUseScreen = task.RegionMode != RecordModel.SupportedRegionMode.None;
                }
                else
                {
                    task.IsUseScreen = Convert.ToBoolean(isUseScreen);
                }

                var isUseCamera = taskEle.Attribute("IsUseCamera")?.Value;
                if (isUseCamera == null)
                {
                    //兼容之前没选择摄像头的任务
                    task.IsUseCamera = task.Webcam != "";
                }
                else
                {
                    task.IsUseCamera = Convert.ToBoolean(isUseCamera);
                }


                // Region is restored only in Custom mode, e.g. "10,20,640,480". Fewer than four
                // parts gives 0,0,100,100, and an unparsable width or height becomes 100.
                if (task.RegionMode == RecordModel.SupportedRegionMode.Custom)
                {
                    var regionStr = taskEle.Attribute("Region")?.Value ?? "";
                    var region = regionStr.Trim().Split(',');
                    if (region.Length >= 4)
                    {
                        task.Region = new Rectangle(StringToInt(region[0], 0),
                            StringToInt(region[1], 0),
                            StringToInt(region[2], 100),
                            StringToInt(region[3], 100));
                    }
                    else
                    {
                        log.WarnFormat("Task {0} doesn't have a valid region, using a default.", name);
                        task.Region = new Rectangle(0, 0, 100, 100);
                    }
                }


                foreach (var element in taskEle.Elements())
                {
                    if (element.Name == "Repeat")
                    {
                        task.Repeat = true;
                        // The comparison ignores case; a missing or invalid count becomes 10.
                        task.RepeatStopManually = string.Compare(element.Attribute("RepeatStopManually")?.Value, "True", true) == 0;
                        task.RepeatStopCount = StringToInt(element.Attribute("RepeatStopCount")?.Value, 10);
                    }
                    else if (element.Name == "Days")
                    {
                        task.Daily = true;
                        foreach (var day in element.Value.Trim().Split(','))
                        {
                            // Only days 0 to 6 are kept and repeats are dropped, so "1,1,9" gives
                            // [1].
                            var dayNum = StringToInt(day, -1);
                            if (dayNum >= 0 && dayNum <= 6 && !task.DaysOn.Contains(dayNum))
                            {
                                task.DaysOn.Add(dayNum);
                            }
                        }
                    }
                }
                tasks.Add(task);
            }
        }

        private static int StringToInt(string str, int defaultValue)
        {
            int result;
            // Null, empty or non-integer text returns defaultValue.
            if (string.IsNullOrEmpty(str) || !int.TryParse(str, out result))
            {
                return defaultValue;
            }
            return result;
        }
    }
}
