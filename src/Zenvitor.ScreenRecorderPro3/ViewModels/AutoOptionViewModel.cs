/*
 * Shows a countdown dialog before a task-completion action such as exit, shutdown or sleep. The
 * constructor starts a one-second DispatcherTimer from 30. Each tick rewrites MessageText by
 * putting the remaining count in place of "[#value#]" in the localized template chosen by the
 * completion option. When the count drops below zero, the timer stops, the window closes and the
 * stored action runs. OK runs the action at once, and Cancel stops the timer without running it.
 */
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using GalaSoft.MvvmLight;
using System;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class AutoOptionViewModel : DialogViewModel
    {
        private Action autoOptionAction;

        private TaskCompletedAction completedOption;

        private DispatcherTimer countDownTimer;

        /// <summary>
        /// Starts at 30. The tick that takes it to -1 fires the action, so the automatic run comes
        /// after about 31 ticks and briefly shows "-1".
        /// </summary>
        private int countDown = 30;

        private string messageText = "";

        public AutoOptionViewModel()
        {
        }

        public AutoOptionViewModel(TaskCompletedAction option, Action action)
        {
            autoOptionAction = action;
            completedOption = option;
            countDown = 30;
            countDownTimer = new DispatcherTimer();
            countDownTimer.Interval = new TimeSpan(0, 0, 0, 1, 0);
            countDownTimer.Tick += OnCountDownTimerTick;
            countDownTimer.Start();
            // For an option with no case in MessageType the template is empty and MessageText
            // stays "".
            if (this.MessageType != "")
            {
                this.MessageText = this.MessageType.Replace("[#value#]", this.countDown.ToString());
            }
        }

        public string MessageType
        {
            get
            {
                switch (this.completedOption)
                {
                    case TaskCompletedAction.ExitDormemexREC:
                        return Localization.Localization.Instance["WillExit"];

                    case TaskCompletedAction.Shutdown:
                        return Localization.Localization.Instance["WillShutDown"];

                    case TaskCompletedAction.Sleep:
                        return Localization.Localization.Instance["WillSleep"];

                    default:
                        return "";
                }
            }
        }

        /// <summary>
        /// Declared with new, so bindings to this type use this field and not the base MessageText.
        /// </summary>
        public new string MessageText
        {
            get
            {
                return this.messageText;
            }
            set
            {
                base.Set<string>("MessageText", ref this.messageText, value);
            }
        }

        /// <summary>
        /// An option without its own case falls back to the generic "OK" text.
        /// </summary>
        public string OKButtonText
        {
            get
            {
                switch (this.completedOption)
                {
                    case TaskCompletedAction.ExitDormemexREC:
                        return Localization.Localization.Instance["Exit"];

                    case TaskCompletedAction.Shutdown:
                        return Localization.Localization.Instance["TaskShutdown"];

                    case TaskCompletedAction.Sleep:
                        return Localization.Localization.Instance["Sleep"];

                    default:
                        return Localization.Localization.Instance["OK"];
                }
            }
        }

        public string CancelButtonText
        {
            get
            {
                return Localization.Localization.Instance["Cancel"];
            }
        }

        /// <summary>
        /// Hides rather than closes and leaves the timer running, so the countdown still ends in
        /// Close and the action.
        /// </summary>
        private void CloseCommandImp(object o)
        {
            BoundedWindow?.Hide();
        }

        private void OnCountDownTimerTick(object sender, EventArgs e)
        {
            this.countDown--;
            this.MessageText = this.MessageType.Replace("[#value#]", this.countDown.ToString());
            if (this.countDown < 0)
            {
                // The timer is stopped and cleared before the action is invoked, so no later tick
                // can invoke the action a second time.
                this.countDownTimer.Stop();
                this.countDownTimer = null;
                BoundedWindow?.Close();
                Action action = this.autoOptionAction;
                action?.Invoke();
            }
        }

        protected override bool OnOK()
        {
            // The action runs before the timer is stopped.
            Action action = this.autoOptionAction;
            action?.Invoke();
            this.countDownTimer.Stop();
            this.countDownTimer = null;
            return base.OnOK();
        }

        /// <summary>
        /// The timer is stopped without invoking the action, so the pending task-completion action
        /// is skipped.
        /// </summary>
        protected override void OnCancel(object param = null)
        {
            this.countDownTimer.Stop();
            this.countDownTimer = null;
            base.OnCancel(null);
        }
    }
}
