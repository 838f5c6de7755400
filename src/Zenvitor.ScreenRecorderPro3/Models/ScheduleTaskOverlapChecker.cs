/*
 * Checks whether a proposed recording schedule collides with any other task that is not stopped.
 * It turns both schedules into concrete time ranges and tests them for intersection. Weekly
 * schedules are expanded to one occurrence per selected weekday and compared across the current,
 * previous and next week, so ranges that cross a week boundary are still caught, while one-off
 * schedules use their fixed start. Names of colliding tasks are added to the caller's list, and an
 * overlap type is returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal static class ScheduleTaskOverlapChecker
    {
        // 依次检测本周、上周、下周
        private static readonly int[] weekOffsets = { 0, -7, 7 };

        // 返回值 : type, 0-无重叠，1-start重叠，2-stop重叠
        // overlappedNames : 被重叠任务的名称
        public static int IsOverlapped(List<ScheduleTask> otherTasks,
            DateTime startTimeChosen,
            TimeSpan thisDuration,
            int thisRepeatCount,
            bool thisDaily,
            int[] thisDaysOn,
            List<string> overlappedNames)
        {
            // This value is written from inside the Select lambda. Since ToArray forces every
            // element, the returned value is the overlap type of the last overlapping task in list
            // order.
            int passed = (int)OverlapType.None;

            var otherArray = otherTasks.ToArray();

            // This task's total span is one duration times the repeat count; for example, 600 s
            // repeated 3 times covers 1800 s.
            var thisLength = TimeSpan.FromSeconds(thisDuration.TotalSeconds * thisRepeatCount);

            // 每个任务返回 0（无重叠）或 索引+1
            var overlapIndies = otherArray.Select((task, index) =>
            {
                // Stopped tasks never collide.
                if (task.Status == ScheduleTask.TaskStatus.Stopped)
                {
                    return 0;
                }

                // A repeating task that ends after a set count spans that many durations. A task
                // that repeats until stopped by hand, or does not repeat, counts as one duration.
                int otherRepCount = task.Repeat && !task.RepeatStopManually ? task.RepeatStopCount : 1;
                var otherLength = TimeSpan.FromSeconds(task.Duration * otherRepCount);

                int overlapType = (int)OverlapType.None;

                if (thisDaily)
                {
                    if (task.Daily)
                    {
                        DateTime today = DateTime.Today;
                        foreach (int d1 in thisDaysOn)
                        {
                            // Places the chosen time of day on weekday d1 of the current week,
                            // using DayOfWeek numbering where Sunday is 0. On a Wednesday (3) with
                            // d1 = 5 the offset is +2 days, giving Friday.
                            DateTime taskStartThis = today + startTimeChosen.TimeOfDay + TimeSpan.FromDays(d1 - (int)today.DayOfWeek);
                            DateTime taskStopThis = taskStartThis + thisLength;

                            foreach (int weekOffset in weekOffsets)
                            {
                                foreach (int d2 in task.DaysOn)
                                {
                                    // The other task's day d2 is placed in the same week as this
                                    // occurrence, then moved by the week offset.
                                    DateTime taskStartOther = taskStartThis.Date + task.StartTime.TimeOfDay + TimeSpan.FromDays(d2 - (int)taskStartThis.DayOfWeek + weekOffset);
                                    DateTime taskStopOther = taskStartOther + otherLength;

                                    overlapType = CompareRange(taskStartOther, taskStopOther, taskStartThis, taskStopThis);
                                    if (overlapType != (int)OverlapType.None) break;
                                }
                                if (overlapType != (int)OverlapType.None) break;
                            }
                            if (overlapType != (int)OverlapType.None) break;
                        }
                    }
                    else
                    {
                        // A one-off other task has a single range, and this task's weekly
                        // occurrences are placed in that range's week and the weeks on either
                        // side.
                        DateTime taskStartOther = task.StartTime;
                        DateTime taskStopOther = taskStartOther + otherLength;

                        foreach (int weekOffset in weekOffsets)
                        {
                            foreach (int d1 in thisDaysOn)
                            {
                                DateTime taskStartThis = taskStartOther.Date + startTimeChosen.TimeOfDay + TimeSpan.FromDays(d1 - (int)taskStartOther.DayOfWeek + weekOffset);
                                DateTime taskStopThis = taskStartThis + thisLength;

                                overlapType = CompareRange(taskStartOther, taskStopOther, taskStartThis, taskStopThis);
                                if (overlapType != (int)OverlapType.None) break;
                            }
                            if (overlapType != (int)OverlapType.None) break;
                        }
                    }
                }
                else
                {
                    // A one-off proposed start is used exactly as given, including its date.
                    DateTime taskStartThis = startTimeChosen;
                    DateTime taskStopThis = taskStartThis + thisLength;

                    if (task.Daily)
                    {
                        foreach (int weekOffset in weekOffsets)
                        {
                            foreach (int d1 in task.DaysOn)
                            {
                                DateTime taskStartOther = taskStartThis.Date + task.StartTime.TimeOfDay + TimeSpan.FromDays(d1 - (int)taskStartThis.DayOfWeek + weekOffset);
                                DateTime taskStopOther = taskStartOther + otherLength;

                                overlapType = CompareRange(taskStartOther, taskStopOther, taskStartThis, taskStopThis);
                                if (overlapType != (int)OverlapType.None) break;
                            }
                            if (overlapType != (int)OverlapType.None) break;
                        }
                    }
                    else
                    {
                        DateTime taskStartOther = task.StartTime;
                        DateTime taskStopOther = taskStartOther + otherLength;

                        overlapType = CompareRange(taskStartOther, taskStopOther, taskStartThis, taskStopThis);
                    }
                }

                if (overlapType != (int)OverlapType.None)
                {
                    passed = overlapType;
                    // Returns the index plus one so that 0 can mean no overlap. Distinct collapses
                    // the zeros, and the check below skips them.
                    return index + 1;
                }
                return 0;
            }).Distinct().ToArray();

            if (overlappedNames != null)
            {
                foreach (var item in overlapIndies)
                {
                    if (item > 0 && item <= otherArray.Length)
                    {
                        overlappedNames.Add(otherArray[item - 1].Name);
                    }
                }
            }
            return passed;
        }

        // 1: this开始时间落在other内；2：other开始时间落在this内
        private static int CompareRange(DateTime taskStartOther, DateTime taskStopOther, DateTime taskStartThis, DateTime taskStopThis)
        {
            // Both ends are inclusive, so ranges that only touch count as overlapping: one ending
            // at 10:00 and another starting at 10:00 return 1. The case where this task's start
            // falls inside the other range is tested first.
            if (taskStartOther <= taskStartThis && taskStartThis <= taskStopOther)
            {
                return (int)OverlapType.Overlap1;
            }
            if (taskStartThis <= taskStartOther && taskStartOther <= taskStopThis)
            {
                return (int)OverlapType.Overlap2;
            }
            return (int)OverlapType.None;
        }

        enum OverlapType
        {
            None,
            Overlap1,
            Overlap2,
        }
    }
}
