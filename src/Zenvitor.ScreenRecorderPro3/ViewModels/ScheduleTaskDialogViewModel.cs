/*
 * Backs the dialog that lists scheduled recordings: it exposes the shared
 * ScheduleTaskManager.TaskList and turns five commands into changes on the selected tasks.
 * Commands that take a parameter pass it through GetTasksOfCommand, change the ScheduleTask
 * objects, and keep the matching ScheduleTaskOperate entry in step by WindowTaskName. New and edit
 * open the settings dialog on a ScheduleTaskViewModel and copy its data back only when the dialog
 * is accepted. The constructor subscribes to a static manager event, so Clear must run when the
 * dialog is finished.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ScheduleTaskDialogViewModel : DialogViewModel
    {
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("timePopTop");

        public override ImageSource Logo
        {
            get { return logo; }
        }
        /// <summary>
        /// Returns the manager's shared collection itself, so additions and removals made through
        /// ScheduleTaskManager show up here directly.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<ScheduleTask> TaskList { get { return ScheduleTaskManager.TaskList; } }
        public int TaskListStatus
        {
            // Always 0; what matters is the PropertyChanged raised for this name when statuses
            // change, which makes bindings on it re-read.
            get { return 0; }
        }
        private ILog log = LogManager.GetLogger(typeof(ScheduleTaskDialogViewModel));
        /// <summary>
        /// True only while at least one task exists; recomputed after create and delete, the only
        /// commands here that change the count.
        /// </summary>
        private bool isShowList = true;
        public bool IsShowList
        {
            get { return this.isShowList; }
            set
            {
                this.Set("IsShowList", ref this.isShowList, value);
            }
        }
        public ICommand NewTaskCommand { get; private set; }
        public ICommand EnableTaskCommand { get; private set; }
        public ICommand StopTaskCommand { get; private set; }
        public ICommand EditTaskCommand { get; private set; }
        public ICommand DeleteTaskCommand { get; private set; }

        public ScheduleTaskDialogViewModel()
        {
            this.NewTaskCommand = new RelayCommand(() => this.NewTaskCommandImp());
            this.EnableTaskCommand = new RelayCommand<object>((object o) => this.EnableTaskCommandImp(o));
            this.StopTaskCommand = new RelayCommand<object>((object o) => this.StopTaskCommandImp(o));
            this.EditTaskCommand = new RelayCommand<object>((object o) => this.EditTaskCommandImp(o));
            this.DeleteTaskCommand = new RelayCommand<object>((object o) => this.DeleteTaskCommandImp(o));

            // A static event keeps a reference to this instance until Clear removes the handler.
            ScheduleTaskManager.TaskListStatusChanged += OnScheduleTaskManagerTaskListStatusChanged;

            this.IsShowList = TaskList.Count > 0;
        }

        public void OnScheduleTaskManagerTaskListStatusChanged()
        {
            RaisePropertyChanged("TaskListStatus");
        }

        public override void Clear()
        {
            base.Clear();

            // Without this, the static event would keep this view model alive and keep calling it
            // after the dialog is gone.
            ScheduleTaskManager.TaskListStatusChanged -= OnScheduleTaskManagerTaskListStatusChanged;
        }

        /// <summary>
        /// Does nothing for a non-task item, an empty name or an unchanged name; a name already in
        /// use shows an error and leaves the task unchanged.
        /// </summary>
        public void RenameTask(object data, string name)
        {
            var task = data as ScheduleTask;
            if (task == null || string.IsNullOrEmpty(name))
                return;

            if (task.Name == name)
                return;
            if (ScheduleTaskManager.TaskExist(name))
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("TaskNameExist").Replace("[#name#]", name), "", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                return;
            }
            task.Name = name;
        }

        private void NewTaskCommandImp()
        {
            // The range is evaluated lazily, so it stops at the first free name: with "Task 1" and
            // "Task 2" taken, the result is "Task 3".
            string taskName = Enumerable.Range(1, int.MaxValue).Select(i => string.Format(CultureInfo.InvariantCulture, "Task {0:D}", i)).First(s => !ScheduleTaskManager.TaskExist(s));
            var taskViewModel = new ScheduleTaskViewModel
            {
                Name = taskName,
                StartTime = System.DateTime.Now.AddMinutes(3)
            };
            // Duration is added as seconds, so a Duration of 60 puts the stop time one minute
            // after the start, three minutes from now.
            taskViewModel.StopTime = taskViewModel.StartTime.AddSeconds(taskViewModel.Duration);

            // On acceptance the settings dialog has already created the ScheduleTaskOperate entry;
            // SaveData must run before CopyData so the new task gets the committed values.
            if (ScheduleTaskSettingDialogHelper.Show(this, taskViewModel))
            {
                taskViewModel.SaveData();

                var task = new ScheduleTask();
                task.CopyData(taskViewModel);

                ScheduleTaskManager.AddTask(task);

                log.InfoFormat("Task created: {0}.", task.GetDetailedInfo());
            }

            this.IsShowList = TaskList.Count > 0;
        }

        private void EnableTaskCommandImp(object param)
        {
            foreach (ScheduleTask task in GetTasksOfCommand(param))
            {
                // Only Pending tasks are resumed; tasks in any other status are skipped.
                if (task.Status == ScheduleTask.TaskStatus.Pending)
                {
                    task.Resume();
                    ScheduleTaskOperate.EnableTask(task.WindowTaskName);
                    // Saves once per changed task, so each change is stored even if a later one
                    // fails.
                    ScheduleTaskManager.SaveTasks();
                }
            }

            this.RaisePropertyChanged("TaskListStatus");
        }

        private void StopTaskCommandImp(object param)
        {
            foreach (ScheduleTask task in GetTasksOfCommand(param))
            {
                // Only Running tasks are suspended and their system entries disabled.
                if (task.Status == ScheduleTask.TaskStatus.Running)
                {
                    task.Suspend();
                    ScheduleTaskOperate.DisableTask(task.WindowTaskName);
                    ScheduleTaskManager.SaveTasks();
                }
            }

            this.RaisePropertyChanged("TaskListStatus");
        }

        private void EditTaskCommandImp(object param)
        {
            ScheduleTask task = null;
            // Only the first selected task is edited, even when several are selected.
            foreach (ScheduleTask t in GetTasksOfCommand(param))
            {
                task = t;
                break;
            }
            if (task != null)
            {
                // Tasks in any other status cannot be edited.
                if (task.Status == ScheduleTask.TaskStatus.Pending
                    || task.Status == ScheduleTask.TaskStatus.Running)
                {
                    var taskViewModel = new ScheduleTaskViewModel(task);
                    log.InfoFormat("Task edit: {0}.", task.Name);

                    if (ScheduleTaskSettingDialogHelper.Show(this, taskViewModel))
                    {
                        taskViewModel.SaveData();
                        task.CopyData(taskViewModel);

                        ScheduleTaskManager.SaveTasks();
                        // Removes every ScheduleTaskOperate entry whose name matches no current
                        // task's WindowTaskName.
                        ScheduleTaskOperate.DeleteAllNotInTasks(ScheduleTaskManager.TaskList.Select(o => o.WindowTaskName).ToList());
                        log.InfoFormat("Task edited: {0}.", task.GetDetailedInfo());
                    }
                }
            }
        }

        private void DeleteTaskCommandImp(object param)
        {
            var tasks = GetTasksOfCommand(param);
            // Because GetTasksOfCommand never returns nulls, this returns early when nothing is
            // selected, before the confirmation appears.
            if (!tasks.Any(t => t != null))
                return;

            if (MessageBoxDialogHelper.Show(this, Localization.Localization.Get("SureToDeleteTask"),
                Localization.Localization.Get("Confirm"), System.Windows.MessageBoxButton.YesNo,
                    System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
            {
                // Each task is removed from the manager by Name and its system entry by
                // WindowTaskName.
                foreach (ScheduleTask task in tasks)
                {
                    ScheduleTaskManager.RemoveTask(task.Name);
                    ScheduleTaskOperate.DeleteTask(task.WindowTaskName);
                }
            }

            // Runs even when the user answers No; the count is then unchanged.
            this.IsShowList = TaskList.Count > 0;
        }

        /// <summary>
        /// Expects an IList such as a multi-selection; any other parameter gives an empty result,
        /// and non-task items are dropped. The result is a new list, so removing tasks from
        /// TaskList does not change the sequence being looped over.
        /// </summary>
        private IEnumerable<ScheduleTask> GetTasksOfCommand(object param)
        {
            List<ScheduleTask> result = new List<ScheduleTask>();
            IList list = param as IList;
            if (list != null)
            {
                foreach (object o in list)
                {
                    ScheduleTask task = o as ScheduleTask;
                    if (task != null)
                    {
                        result.Add(task);
                    }
                }
            }

            return result;
        }
    }
}
