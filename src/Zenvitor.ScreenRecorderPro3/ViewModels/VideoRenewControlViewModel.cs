/*
 * Drives the progress dialog for renewing a recorded file: the file is repaired, or else copied,
 * into the output folder under a timestamped name. StartConvertCommand does the work on a worker
 * task and sets CopySucess when it finishes. A 500 ms timer started in the constructor moves
 * Progress forward on its own in random steps, and marks completion at 100 only once CopySucess is
 * true and at least seven ticks have passed. StopCommand then moves the result into the edit
 * window's file list and removes the source file. The host listens to MinWindow and Close.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoRenewControlViewModel : ViewModelBase
    {
        private ILog log = LogManager.GetLogger(typeof(VideoCompressingControlViewModel));
        /// <summary>
        /// A System.Timers.Timer, so OnRenewTimerElapsed runs on a thread-pool thread and sets the
        /// bound properties from there.
        /// </summary>
        private Timer renewTimer;

        private double progress;

        private bool isCompleted;

        private bool showClose;

        public string newFilePath { get; set; }
        public RecordAVFile file { get; set; }       

        public event Action MinWindow = delegate { };

        public event Action Close = delegate { };

        /// <summary>
        /// Counts timer ticks from the moment of construction, not from the start of the
        /// conversion.
        /// </summary>
        public int Count { get; set; }

        public bool CopySucess { get; set; }

        public GalaSoft.MvvmLight.ViewModelBase OwnerWindowVM { get;  set; }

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

        public bool IsCompleted
        {
            get
            {
                return this.isCompleted;
            }

            set
            {
                this.Set("IsCompleted", ref this.isCompleted, value);
            }
        }

        public IntPtr HostWindowHandle { get; set; } = IntPtr.Zero;

        public bool ShowClose
        {
            get
            {
                return showClose;
            }

            protected set
            {
                Set("ShowClose", ref showClose, value);
            }
        }

        public ICommand OpenFolderCommand { get; private set; }

        public ICommand MinCommand { get; private set; }

        public ICommand CloseCommand { get; private set; }

        public ICommand StartConvertCommand { get; private set; }

        public ICommand StopCommand { get; private set; }

        /// <summary>
        /// The timer starts here, before any command runs, so progress already moves while the
        /// dialog waits for StartConvertCommand.
        /// </summary>
        public VideoRenewControlViewModel()
        {
            StartConvertCommand = new RelayCommand(StartConvertCommandImp);
            StopCommand = new RelayCommand(StopCommandImp);
            OpenFolderCommand = new RelayCommand(OpenFolderCommandImp);
            MinCommand = new RelayCommand(MinCommandImp);
            CloseCommand = new RelayCommand(CloseCommandImp);

            this.renewTimer = new Timer { Interval = 500 };
            this.renewTimer.Elapsed += OnRenewTimerElapsed;
            this.renewTimer.Start();
        }

        /// <summary>
        /// Opens the folder that holds the new file and then closes the dialog.
        /// </summary>
        private void OpenFolderCommandImp()
        {
            FileDirectoryHelper.OpenDirectory(null, newFilePath);
            this.CloseCommand.Execute(null);
        }

        private void MinCommandImp()
        {
            this.MinWindow();
        }

        private void CloseCommandImp()
        {           
                this.Close();  
        }

        /// <summary>
        /// On failure the exception is logged, the "AdminSatrt" event is raised on the UI thread
        /// and CopySucess stays false. The timer then keeps creeping below 95 and never reports
        /// completion.
        /// </summary>
        private void StartConvertCommandImp()
        {
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                this.CopySucess = false;

                try
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "start_renew_file_times", 1);

                    // The name follows the pattern yyyyMMdd_HHmmss, followed by a dot and the
                    // source's FileExt, in the local time of the call. Two runs within the same
                    // second resolve to the same path, and the copy fallback overwrites it.
                    newFilePath = DateTime.Now.ToString("yyyyMMdd_HHmmss") + "." + file.FileExt;
                    newFilePath = Path.Combine(AppSettings.OutputSaveDir, newFilePath);

                    Repair(this.file.FileRenewName, this.newFilePath);

                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "success_renew_file_times", 1);

                    CopySucess = true;
                }
                catch (Exception ex)
                {
                    this.log.Error("Renew_file:", ex);

                    System.Windows.Application.Current.Dispatcher.Invoke(() =>
                    {
                        UIRecOptions.Instance.RaiseEvent("AdminSatrt"); 
                    });
                }
            });
        }

        /// <summary>
        /// Adds the new file to the edit list. Only when the list then contains it is the renew
        /// source file deleted and the original record removed, with the new entry passed to
        /// DeleteFile; if it is absent, the source is left untouched.
        /// </summary>
        private void StopCommandImp()
        {
            VideoEditWindowHelper.instance?.AddVideoFile(newFilePath);

            var hasExisted = VideoEditWindowHelper.instance?.RecFileList.Any(o => o.FullPath == newFilePath) == true;
            if (hasExisted)
            {
                FileDirectoryHelper.TryDelFile(this.file.FileRenewName);
                VideoEditWindowHelper.instance.DeleteFile(new System.Collections.Generic.List<RecordAVFile>() { this.file }, true, VideoEditWindowHelper.instance.RecFileList.FirstOrDefault(o => o.FullPath == newFilePath));
            }
        }

        /// <summary>
        /// Tries a real repair first. If DoRepair returns false or leaves no output file, the
        /// broken file is copied over the target unchanged. Either way the target exists
        /// afterwards, unless the copy throws.
        /// </summary>
        private void Repair(string filePath, string newFilePath)
        {
            var oldFilePath = filePath;
            var repair = new VideoRepair()
            {
                BrokenFilePath = oldFilePath,
                RepairFilePath = newFilePath
            };

            if (!repair.DoRepair() || !File.Exists(newFilePath))
            {
                System.IO.File.Copy(oldFilePath, newFilePath, true);
            }
        }

        /// <summary>
        /// For ticks 1 to 6, while Progress is below 80, it adds Next(5, 15 + Count), so 5 to 15 on
        /// tick 1. A value of 79 can jump as high as 94.
        /// </summary>
        private void OnRenewTimerElapsed(object sender, ElapsedEventArgs e)
        {
            Count++;
            Random ran = new Random();

            if (Count < 7)
            {
                int seek = ran.Next(5, 15 + Count);
                if (this.progress < 80)
                {
                    this.Progress = this.progress + seek;
                }
            }
            else
            {
                // From tick 7 onward the step drops to 0 to 4 and stops at 95 or above, capping
                // the crawl at 98 until success forces 100 and stops the timer.
                if (this.CopySucess == true)
                {
                    this.IsCompleted = true;
                    this.ShowClose = true;
                    this.Progress = 100;  
                    this.renewTimer.Stop();
                    return;
                }
                else
                {
                    int seek = ran.Next(5);
                    if (this.progress < 95)
                    {
                        this.Progress = this.progress + seek;
                    }
                }
            }
        }
    }
}
