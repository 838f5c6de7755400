/*
 * Validates and commits the settings dialog for one ScheduleTaskViewModel. OnOK asks the view
 * model to validate and maps the returned code to a localized message. On failure it shows that
 * message and returns false. On success it checks registration, may show the trial warning, and
 * creates the ScheduleTaskOperate entry from the view model before returning true.
 * ScheduleTaskDialogViewModel then copies the view model into a ScheduleTask.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ScheduleTaskSettingDialogViewModel : DialogViewModel
    {
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("addtaskPopTop");
        public override ImageSource Logo
        {
            get { return logo; }
        }
        /// <summary>
        /// The instance the caller passed in, so edits made in the dialog land on it directly; the
        /// caller saves them only after an accepted result.
        /// </summary>
        public ScheduleTaskViewModel Task { get; private set; }
        public ScheduleTaskSettingDialogViewModel(ScheduleTaskViewModel task)
        {
            this.Task = task;
        }

        /// <summary>
        /// Returning true accepts the settings; false rejects them, after showing a reason in every
        /// case except a declined trial.
        /// </summary>
        protected override bool OnOK()
        {
            string errMessage = "";
            // Validte fills this with the names of conflicting tasks, and it is read only for
            // TimeOverlapped.
            List<string> timeOverlappedTasks = new List<string>();
            var err = Task.Validte(timeOverlappedTasks);

            switch (err)
            {
                case ScheduleTaskViewModel.ValidateErrorCode.EmptyName:
                    errMessage = Localization.Localization.Get("TaskNameWarn");
                    break;
                // An empty name and a duplicate name both show the same warning.
                case ScheduleTaskViewModel.ValidateErrorCode.DuplicateName:
                    errMessage = Localization.Localization.Get("TaskNameWarn");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.InvalidStartTime:
                    errMessage = Localization.Localization.Get("TaskStartTimeWarn");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.InvalidDuration:
                    errMessage = Localization.Localization.Get("TaskIntervalWarn");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.InvalidStopTime:
                    errMessage = Localization.Localization.Get("TaskStopTimeWarn");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.InvalidRegion:
                    errMessage = Localization.Localization.Get("TaskRegionWarn");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.RegionNeed:
                    errMessage = Localization.Localization.Get("TaskNeedSetRec");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.TimeOverlapped:
                    StringBuilder sb = new StringBuilder();
                    // Joins the names with commas, e.g. ["A", "B", "C"] becomes "A, B, C", which
                    // replaces the [#tasks#] token.
                    for (int i = 0; i < timeOverlappedTasks.Count; i++)
                    {
                        sb.Append(timeOverlappedTasks[i]);
                        if (i < timeOverlappedTasks.Count - 1)
                            sb.Append(", ");
                    }
                    errMessage = Localization.Localization.Get("TaskOverlappedWith").Replace("[#tasks#]", sb.ToString());
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.DailyDaysNotSet:
                    errMessage = Localization.Localization.Get("TaskSetDailyForDays");
                    break;
                case ScheduleTaskViewModel.ValidateErrorCode.NoError:
                    break;
                default:
                    // Any code not listed above gets the generic text followed by the enum
                    // member's name.
                    errMessage = Localization.Localization.Get("InvalidTaskSet") + ' ' + err.ToString();
                    break;
            }
            if (err == ScheduleTaskViewModel.ValidateErrorCode.NoError)
            {
                if (!RegisterMgr.IsRegistered)
                {
                    // When App.IsWPS or App.IsEvviria is set, an unregistered copy is accepted
                    // here without CreateTask being called.
                    if (App.IsWPS || App.IsEvviria)
                    {
                        return true;
                    }
                    // The trial warning is shown first; TrialRecContinue, read afterwards, decides
                    // whether to create the entry and accept or to reject.
                    RegisterMgr.WarnTrial(false);
                    if (RegisterMgr.TrialRecContinue)
                    {
                        ScheduleTaskOperate.CreateTask(Task.WindowTaskName, Task.StartTime, Task.DaysOn);
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // A registered copy always creates the entry from WindowTaskName, StartTime
                    // and DaysOn before accepting.
                    ScheduleTaskOperate.CreateTask(Task.WindowTaskName, Task.StartTime, Task.DaysOn);
                    return true;
                }
            }
            else
            {
                // Every failing code assigns a message above; this check only skips the box when
                // that lookup gives an empty string.
                if (!string.IsNullOrEmpty(errMessage))
                {
                    MessageBoxDialogHelper.Show(this, errMessage, "", Localization.Localization.Get("IGotIt"), MessageBoxImage.Error);
                }
                return false;
            }
        }
    }
}
