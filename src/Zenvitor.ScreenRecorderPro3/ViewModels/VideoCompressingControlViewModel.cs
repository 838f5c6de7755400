/*
 * View model for a single-file compression dialog. It wraps a VideoCompressor and turns its
 * ConvertTick and CompressStateChanged events into the bindable Progress, IsConverting,
 * IsCompleted and ShowClose values, and it exposes RelayCommands to start, stop, view, upload and
 * close. The caller sets DstFilePath, Mode and IsTrialRecContinue before StartConvertCommand runs,
 * because those values are read only at that moment. State callbacks run on the UI thread, and any
 * end state other than Completed raises Close. Clear should be called when the dialog is done, so
 * the compressor's events are detached and it is disposed.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.Views;

using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

using log4net;

using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using WXFFMPEG = Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{

    class VideoCompressingControlViewModel:GalaSoft.MvvmLight.ViewModelBase
    {
        /// <summary>
        /// Passed as the owner argument to MessageBoxDialogHelper.Show for the stop-confirmation
        /// and export-error dialogs.
        /// </summary>
        public ViewModelBase OwnerWindowVM { get; set; }        /// <summary>
        /// “UploadCommand”命令的可见性
        /// </summary>
        public Visibility UploadCommandVisibility
        {
            get { return uploadCommandVisibility; }
            // MvvmLight's Set raises PropertyChanged only when the value actually changes; every
            // property setter in this class works the same way.
            set { Set(nameof(UploadCommandVisibility), ref uploadCommandVisibility, value); }
        }
        /// <summary>
        /// 设置时间
        /// </summary>
        public ICommand SetTimeCommand
        {
            get;
            private set;
        }
        /// <summary>
        /// 开始转换命令
        /// </summary>
        public ICommand StartConvertCommand { get; private set; }
        /// <summary>
        /// 结束转换命令
        /// </summary>
        public ICommand StopConvertCommand { get; private set; }
        /// <summary>
        /// 查看文件命令
        /// </summary>
        public ICommand ViewFileCommand { get; private set; }
        /// <summary>
        /// 打开文件所在文件夹命令
        /// </summary>
        public ICommand OpenFolderCommand { get; private set; }
        /// <summary>
        /// 最小化命令
        /// </summary>
        public ICommand MinCommand { get; private set; }
        /// <summary>
        /// 关闭命令
        /// </summary>
        public ICommand CloseCommand { get; private set; }
        /// <summary>
        /// 转换进度
        /// </summary>
        public double Progress
        {
            get { return progress; }
            set { Set("Progress", ref progress, value); }
        }
        /// <summary>
        /// 是否正在转换
        /// </summary>
        public bool IsConverting
        {
            get { return isConverting; }
            set { Set("IsConverting", ref isConverting, value); }
        }
        /// <summary>
        /// 是否已经完成（转换，压缩，压制等）
        /// </summary>
        public bool IsCompleted
        {
            get { return isCompleted; }
            set { Set("IsCompleted", ref isCompleted, value); }
        }
        /// <summary>
        /// 是否显示关闭按钮
        /// </summary>
        public bool ShowClose
        {
            get { return showClose; }
            // Within this class it becomes true only when compression reaches Completed.
            protected set { Set("ShowClose", ref showClose, value); }
        }
        /// <summary>
        /// 是否显示最小化按钮
        /// </summary>
        public bool ShowMin
        {
            get { return showMin; }
            protected set { Set(nameof(ShowMin), ref showMin, value); }
        }
        /// <summary>
        /// 输出文件的路径
        /// </summary>
        public string DstFilePath
        {
            get;
            set;
        }

        /// <summary>
        /// Passed unchanged as the second argument of VideoCompressor.StartCompress; this class
        /// gives it no meaning of its own.
        /// </summary>
        public int Mode
        {
            get;
            set;
        }

        private static readonly ILog log = LogManager.GetLogger(typeof(VideoCompressingControlViewModel));
        /// <summary>
        /// Static, so one value is shared by every instance; UploadCommandImp reads it as the size
        /// string of the uploaded file.
        /// </summary>
        private VideoCompressor compressor;        public static long CompressSize = 0;
        /// <summary>
        /// Copied onto the compressor only when StartConvertCommand runs, so later changes do not
        /// affect a compression already started.
        /// </summary>
        public bool IsTrialRecContinue = false;
        private double progress;
        private bool isConverting;
        private bool isCompleted;
        private bool showClose;
        private bool showMin = true;
        /// <summary>
        /// The constructor subscribes to the compressor's events. It then decides upload visibility
        /// from the RecordAVFileList entry whose FullPath equals the compressor's SrcFile; when no
        /// entry matches, a default RecordAVFile is checked instead.
        /// </summary>
        private Visibility uploadCommandVisibility = Visibility.Collapsed;        public VideoCompressingControlViewModel(VideoCompressor compressor)
        {
            this.compressor = compressor;

            if (this.compressor != null)
            {
                this.compressor.ConvertTick += OnConvertTick;
                this.compressor.CompressStateChanged += OnCompressStateChanged;
            }
            var file = RecordAVFileList.FileList.Where(o => o.FullPath == compressor.SrcFile).FirstOrDefault();
            if (file == null)
            {
                file = new RecordAVFile();
            }
            // Upload is offered only for recordings that are video and only outside the
            // App.IsDrateVan, App.IsWPS and App.IsEvviria builds.
            if (file.FileProperties == enumFilePropertity.AVFiles && !file.IsAudio && !App.IsDrateVan && !App.IsWPS && !App.IsEvviria)
            {
                UploadCommandVisibility = Visibility.Visible;
            }
            // The compress_file_time statistic is timed from construction, not from
            // StartConvertCommand, so any wait before the user starts is included.
            compressStartTime = DateTime.Now;
            StartConvertCommand = new RelayCommand(StartConvertCommandImp);
            StopConvertCommand = new RelayCommand(StopConvertCommandImp);
            ViewFileCommand = new RelayCommand(ViewFileCommandImp);
            OpenFolderCommand = new RelayCommand(OpenFolderCommandImp);
            MinCommand = new RelayCommand(MinCommandImp);
            CloseCommand = new RelayCommand(CloseCommandImp);
            UploadCommand = new RelayCommand(UploadCommandImp);
            SetTimeCommand = new RelayCommand(SetTimeCommandImp);
        }

        /// <summary>
        /// 转换窗口最小化
        /// </summary>
        public event Action MinWindow = delegate { };
        /// <summary>
        /// 转换窗口关闭
        /// </summary>
        public event Action Close = delegate { };

        public IntPtr HostWindowHandle { get; set; } = IntPtr.Zero;
        /// <summary>
        /// 清除内存
        /// </summary>
        public void Clear()
        {
            // Detaching before Dispose keeps late events from the compressor away from this view
            // model. Setting the field to null then makes OnCompressStateChanged and the
            // null-checked commands do nothing.
            if (compressor != null)
            {
                compressor.ConvertTick -= OnConvertTick;
                compressor.CompressStateChanged -= OnCompressStateChanged;
                compressor.Dispose();
            }
            compressor = null;
        }

        public ICommand UploadCommand
        {
            get;
            private set;
        }


        /// <summary>
        /// 最小化窗口
        /// </summary>
        private void MinCommandImp()
        {
            MinWindow();
        }
        /// <summary>
        /// 关闭窗口
        /// </summary>
        private void CloseCommandImp()
        {
            Close();
        }
        /// <summary>
        /// 开始转换视频
        /// </summary>
        private void StartConvertCommandImp()
        {
            if (compressor != null)
            {

                var isTrialRecContinue = IsTrialRecContinue;
                compressor.IsTrialRecContinue = isTrialRecContinue;
                compressor.StartCompress(DstFilePath, Mode);
            }
        }

        /// <summary>
        /// Builds a new RecordAVFile for the compressed output: the path comes from DstFilePath and
        /// the size from the static CompressSize. Duration, bitrate, fps, record mode, picture name
        /// and FileRenewName are copied from the source recording's entry. The file goes to
        /// VideoFileUploadHelper and the dialog is closed. It reads compressor.SrcFile, so it must
        /// run before Clear.
        /// </summary>
        private void UploadCommandImp()
        {
            var file = RecordAVFileList.FileList.Where(o => o.FullPath == compressor.SrcFile).FirstOrDefault();
            if (file == null)
            {
                file = new RecordAVFile();
            }
            var newPath = DstFilePath;
            var size = CompressSize.ToString();
            var duration = file.Duration.ToString();
            var bitrate = file.Bitrate.ToString();
            var fps = file.Fps.ToString();
            var mode = file.RecMode.ToString();
            var photoPath = file.FilePicName;
            var oldPath = file.FileRenewName;
            VideoFileUploadHelper.UploadRecordAVFile(ViewModelLocator.Instance.Main, new RecordAVFile(newPath, size, duration, bitrate, fps, photoPath, oldPath, mode), "ShowMore");
            CloseCommand.Execute(null);
        }
        /// <summary>
        /// 设置时间
        /// </summary>
        private void SetTimeCommandImp()
        {
            var file = RecordAVFileList.FileList.Where(o => o.FullPath == compressor.SrcFile).FirstOrDefault();
            if (file == null)
            {
                file = new RecordAVFile();
            }

            // Uses 30% of the source duration, rounded by Convert.ToInt32. For example, Duration
            // "100" gives 30 and "125" gives 37.5, which rounds to 38. Duration's string form must
            // parse as an integer, or int.Parse throws FormatException.
            var time = Convert.ToInt32(int.Parse(file.Duration.ToString()) * 0.3);
            compressor?.SetTime(time);
        }
        /// <summary>
        /// 停止转换视频
        /// </summary>
        private void StopConvertCommandImp()
        {
            // Asks for confirmation only while the state is Coverting, and any answer other than
            // Yes leaves compression running. In any other state StopCompress is called at once
            // without a prompt.
            if (compressor?.State == WXFFMPEG.ConvertState.Coverting && MessageBoxDialogHelper.Show(OwnerWindowVM, Localization.Localization.Get("StopCompressConfirm"),
                Localization.Localization.Get("FileCompression"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }
            compressor?.StopCompress();
        }
        /// <summary>
        /// 查看转换后的视频
        /// </summary>
        private void ViewFileCommandImp()
        {
            // The dialog is closed first, so Close subscribers run before the player is launched.
            CloseCommand.Execute(null);

            if (AppSettings.IsCallSystemPlayer)
            {
                // A failure to launch the external player is only logged, so this command does not
                // throw from here.
                try
                {
                    FileManager.OpenLocalUrl(DstFilePath);
                }
                catch (Exception e)
                {
                    log.ErrorFormat("Failed to play file, {0}, {1}.", DstFilePath, e.Message);
                }
            }
            else
            {
                // Built-in player path; it gets the source file's frame rate, or 0 once the
                // compressor has been cleared.
                VideoPlayWindowHelper.Show(null, DstFilePath, 0, compressor != null ? compressor.SrcFileFps : 0, false);
            }
        }
        /// <summary>
        /// 打开文件所在文件夹
        /// </summary>
        private void OpenFolderCommandImp()
        {
            FileDirectoryHelper.OpenDirectory(null, DstFilePath);
            CloseCommand.Execute(null);
        }
        /// <summary>
        /// 修改转换进度
        /// </summary>
        /// <param name="arg"></param>
        private void OnConvertTick(int arg)
        {
            // The tick value is stored as given, so the bound progress view sees whatever scale
            // the compressor reports.
            Progress = arg;

        }
        DateTime compressStartTime = DateTime.Now;

        /// <summary>
        /// 转换状态改变
        /// </summary>
        private void OnCompressStateChanged()
        {
            if (compressor == null)
                return;

            // The state is read once and captured, so the log line and the dispatched block act on
            // the same value.
            var state = compressor.State;
            if (state == WXFFMPEG.ConvertState.Errored)
            {
                log.ErrorFormat("Video convert state: {0}, {1}.", state.ToString(), compressor.LastError);
            }
            // Dispatcher.Invoke runs the block synchronously on the UI thread, where bound
            // properties and dialogs are touched. When Application.Current is null the block does
            // not run at all.
            Application.Current?.Dispatcher.Invoke(() =>
            {
                IsConverting = state == WXFFMPEG.ConvertState.Coverting;

                if (state == WXFFMPEG.ConvertState.Errored)
                {
                    MessageBoxDialogHelper.Show(OwnerWindowVM, $"{Localization.Localization.Get("ExportFailed")}\n{compressor.LastError }", Localization.Localization.Get("Export"), MessageBoxButton.OK, MessageBoxImage.Error);
                }
                else if (state == WXFFMPEG.ConvertState.Completed)
                {
                    var endTime = DateTime.Now;
                    // For example, if construction and completion are 12.5 seconds apart, "12500"
                    // is recorded as the compress_file_time value.
                    var cost = endTime - compressStartTime;
                    BehaviorStatistics.RealTimeSetDataNew("compress_file_time", cost.TotalMilliseconds.ToString());
                    IsCompleted = true;
                    ShowClose = true;
                    // Hands the output to the video edit window when an instance exists; otherwise
                    // this step is skipped.
                    VideoEditWindowHelper.instance?.AddVideoFile(DstFilePath);


                }

                // Errored and any other state that is neither running nor completed close the
                // dialog; on error this happens after the error dialog returns. Completed keeps
                // the dialog open so the user can view the file, open its folder or upload it.
                if (state != WXFFMPEG.ConvertState.Completed && state != WXFFMPEG.ConvertState.Coverting)
                {
                    Close();
                }

            });
        }
    }

}
