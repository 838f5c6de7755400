/*
 * Wraps a VideoRepair in a dialog: DoRepair runs the repair on a worker task while a second task
 * raises Progress by 5 every 500 ms on the dispatcher. When the repair returns, IsConverting is
 * cleared, which ends the progress loop, and that loop then sets Progress to 100. ConvertFiled
 * holds the inverse of the result. Complete closes the dialog only on success.
 */
using System;
using System.Threading.Tasks;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoRepairViewModel : DialogViewModel
    {
        public VideoRepair VideoRepair { get; set; }
        private ILog log = LogManager.GetLogger(typeof(VideoRepairViewModel));

        public VideoRepairViewModel(VideoRepair videoRepair)
        {
            this.VideoRepair = videoRepair;
        }
        public async Task<bool> DoRepair()
        {
            this.IsConverting = true;

            // This task is not awaited; it keeps polling IsConverting from its own thread and
            // reaches 100 after 20 steps, about ten seconds, if the repair is still running.
            Task.Factory.StartNew(() =>
            {
                while (this.IsConverting)
                {
                    System.Windows.Application.Current.Dispatcher.Invoke(() =>
                    {
                        this.Progress = (this.Progress + 5 <= 100) ? this.Progress + 5 : 100;
                    });

                    System.Threading.Thread.Sleep(500);
                }

                System.Windows.Application.Current.Dispatcher.Invoke(() =>
                {
                    this.Progress = 100;
                });
            });

            // A null VideoRepair yields false, so ConvertFiled becomes true without any repair
            // being attempted.
            bool result = await Task.Factory.StartNew(() =>
            {
                if (VideoRepair != null)
                {
                    return VideoRepair.DoRepair();
                }

                return false;
            });

            this.ConvertFiled = !result;
            this.IsConverting = false;

            return result;
        }

        /// <summary>
        /// A failed result leaves the dialog open, so ConvertFiled can be shown.
        /// </summary>
        public void Complete(bool result)
        {
            if (result)
            {
                this.CloseCommand?.Execute(result);
            }
        }

        private double progress;

        public double Progress
        {
            get
            {
                return this.progress;
            }

            set
            {
                this.Set("Progress", ref this.progress, value);
            }
        }

        private bool isConverting;

        public bool IsConverting
        {
            get { return this.isConverting; }
            set { this.Set("IsConverting", ref this.isConverting, value); }
        }

        private bool convertFiled;

        public bool ConvertFiled
        {
            get
            {
                return this.convertFiled;
            }

            set
            {
                this.Set("ConvertFiled", ref this.convertFiled, value);
            }
        }
    }
}
