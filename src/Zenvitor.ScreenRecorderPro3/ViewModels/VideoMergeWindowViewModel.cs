/*
 * View model for the merge dialog. It builds a VideoMerge from the given recordings and
 * resolution, mirrors its ConvertTick and MergeStateChanged events into the bindable Progress,
 * IsConverting, IsCompleted and ShowClose values, and exposes commands to start, stop, view,
 * upload and close. The caller sets DstFilePath before StartConvertCommand runs. On completion,
 * OnMergeStateChanged builds OutFile from the merged file's media info, and both UploadCommand and
 * the built-in player read that object. State changes are handled on the UI thread, any end state
 * other than Completed raises Close, and Clear detaches from and disposes the merger.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.Views;

using GalaSoft.MvvmLight.Command;

using log4net;

using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using WXFFMPEG = Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoMergeWindowViewModel : DialogViewModel
    {        /// <summary>
             /// “UploadCommand”命令的可见性
             /// </summary>
        public Visibility UploadCommandVisibility
        {
            get { return uploadCommandVisibility; }
            set { Set(nameof(UploadCommandVisibility), ref uploadCommandVisibility, value); }
        }
        /// <summary>
        /// Entries are written under the VideoCompressingControlViewModel logger name, so merge
        /// messages appear alongside compression ones.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(VideoCompressingControlViewModel));
        /// <summary>
        /// Created in the constructor and held until Clear disposes it and sets it to null; every
        /// later use checks for null.
        /// </summary>
        private VideoMerge mergeor;
        private double progress;
        private bool isConverting;
        private bool isCompleted;
        private bool showClose;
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
        public ICommand UploadCommand { get; private set; }
        /// <summary>
        /// 开始转换命令
        /// </summary>
        public ICommand StartConvertCommand { get; private set; }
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

        public int Mode
        {
            get;
            set;
        }

        public IntPtr HostWindowHandle { get; set; } = IntPtr.Zero;
        /// <summary>
        /// Stays null until a merge completes in OnMergeStateChanged, unless a caller assigns it
        /// through the public setter. UploadCommandImp and the built-in player path read it.
        /// </summary>
        public RecordAVFile OutFile
        {
            get;
            set;
        }
        private Visibility uploadCommandVisibility = Visibility.Collapsed;
        private bool showMin = true;
        /// <summary>
        /// Upload visibility here depends only on the App.IsDrateVan, App.IsWPS and App.IsEvviria
        /// flags, with no check of the file type.
        /// </summary>
        public VideoMergeWindowViewModel(List<RecordAVFile> filelist, string resolution)
        {
            mergeor = new VideoMerge(filelist, resolution);

            if (mergeor != null)
            {
                mergeor.ConvertTick += OnConvertTick;
                mergeor.MergeStateChanged += OnMergeStateChanged;
            }
            if (!App.IsDrateVan && !App.IsWPS && !App.IsEvviria)
            {
                UploadCommandVisibility = Visibility.Visible;
            }
            StopConvertCommand = new RelayCommand(StopConvertCommandImp);
            ViewFileCommand = new RelayCommand(ViewFileCommandImp);
            OpenFolderCommand = new RelayCommand(OpenFolderCommandImp);
            MinCommand = new RelayCommand(MinCommandImp);
            CloseCommand = new RelayCommand(CloseCommandImp);
            UploadCommand = new RelayCommand(UploadCommandImp);
            StartConvertCommand = new RelayCommand(StartConvertCommandImp);
        }

        /// <summary>
        /// 转换窗口最小化
        /// </summary>
        public event Action MinWindow = delegate { };
        /// <summary>
        /// 转换窗口关闭
        /// </summary>
        public event Action Close = delegate { };



        /// <summary>
        /// 最小化窗口
        /// </summary>
        private void MinCommandImp()
        {
            // Minimizing is passed to the video edit window's MinCommand instead of raising
            // MinWindow; when no edit window instance exists, nothing happens.
            VideoEditWindowHelper.instance?.MinCommand.Execute(null);
        }
        /// <summary>
        /// 关闭窗口
        /// </summary>
        private void CloseCommandImp()
        {
            Close();
        }

        private void StartConvertCommandImp()

        {
            if (mergeor != null)
            {
                // Only DstFilePath is passed, because the file list and resolution were fixed when
                // the VideoMerge was built in the constructor.
                mergeor.StartCompress(DstFilePath);
            }
        }

        private void UploadCommandImp()
        {
            // Uploads OutFile as filled in on completion, then closes the dialog.
            VideoFileUploadHelper.UploadRecordAVFile(ViewModelLocator.Instance.Main, OutFile, "ShowMore");
            CloseCommand.Execute(null);
        }
        /// <summary>
        /// 停止转换视频
        /// </summary>
        private void StopConvertCommandImp()
        {
            // Asks for confirmation only while the state is Coverting, with this view model as
            // owner; any answer but Yes leaves the merge running. In other states StopMerge runs
            // without asking.
            if (mergeor?.State == WXFFMPEG.ConvertState.Coverting && MessageBoxDialogHelper.Show(this, Localization.Localization.Get("StopMergeConfirm"),
                Localization.Localization.Get("MergeFileWindow"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }
            mergeor?.StopMerge();
        }
        /// <summary>
        /// 查看转换后的视频
        /// </summary>
        private void ViewFileCommandImp()
        {
            CloseCommand.Execute(null);

            if (AppSettings.IsCallSystemPlayer)
            {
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
                // The frame rate comes from OutFile's media info, or 0 while OutFile is null.
                VideoPlayWindowHelper.Show(null, DstFilePath, 0, OutFile != null ? OutFile.Fps : 0, false);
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
            Progress = arg;

        }

        /// <summary>
        /// 转换状态改变
        /// </summary>
        private void OnMergeStateChanged()
        {
            if (mergeor == null)
                return;

            // The state is read once and captured, so the log line and the dispatched block act on
            // the same value.
            var state = mergeor.State;
            if (state == WXFFMPEG.ConvertState.Errored)
            {
                log.ErrorFormat("Video convert state: {0}, {1}.", state.ToString(), mergeor.LastError);
            }
            // Runs synchronously on the UI thread, where bound properties and dialogs are touched;
            // when Application.Current is null, the block is skipped.
            Application.Current?.Dispatcher.Invoke(() =>
            {
                IsConverting = state == WXFFMPEG.ConvertState.Coverting;

                if (state == WXFFMPEG.ConvertState.Errored)
                {
                    // A missing input file is recognised only when LastError exactly equals the
                    // localized "FileNotFound" text; every other error falls through to the
                    // generic failure dialog.
                    if (mergeor.LastError == Localization.Localization.Get("FileNotFound"))
                    {
                        // The dialog offers a Remove button, and entries are removed only when the
                        // result is OK.
                        if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, $"{Localization.Localization.Get("FileNotFound")}{""}", Localization.Localization.Get("Error"), Localization.Localization.Get("Remove"),MessageBoxImage.Error) == MessageBoxResult.OK)
                        {
                            // Every merge entry whose FullPath equals ErrorPath is removed from
                            // RecordAVFileList, so duplicates of the missing path are all removed.
                            foreach (var item in mergeor.FileList)
                            {
                                if (item.FullPath == mergeor.ErrorPath)
                                {
                                    RecordAVFileList.Remove(item);
                                }
                            }
                        }
                    }
                    else
                    {
                        MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, $"{Localization.Localization.Get("MergeFileFailed")}\n{mergeor.LastError }", Localization.Localization.Get("MergeFileWindow"), MessageBoxButton.OK,MessageBoxImage.Error);
                    }
                }
                else if (state == WXFFMPEG.ConvertState.Completed)
                {
                    IsCompleted = true;
                    ShowClose = true;
                    // OutFile is created before the media info is read, so it exists even when
                    // that read fails.
                    OutFile = new RecordAVFile(mergeor.dstFilePath, false);
                    var errorCode = 0;
                    var handle = WXFFMPEG.WXMediaInfoLib.WXMediaInfoCreateFast(mergeor.dstFilePath, ref errorCode);
                    // An errorCode of 0 means the media info was read. Only then are bitrate, fps,
                    // size and duration copied onto OutFile, CanOperate set and the file handed to
                    // the edit window; otherwise OutFile keeps only what its constructor set.
                    if (errorCode == 0)
                    {
                        var bitrate = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetVideoBitrate(handle);
                        var fps = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(handle);
                        var size = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetFileSize(handle);
                        var duration = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetFileDuration(handle);
                        OutFile.Bitrate = bitrate;
                        OutFile.Fps = (float)fps;
                        OutFile.Size = size;
                        // The native duration value is divided by 1000 and stored as a string.
                        OutFile.Duration = (duration / 1000).ToString();
                        OutFile.CanOperate = true;
                        VideoEditWindowHelper.instance?.AddVideoFile(mergeor.dstFilePath);
                    }
                    // The native handle is released whenever one was returned, whether or not
                    // errorCode reported success.
                    if (handle != IntPtr.Zero)
                        WXFFMPEG.WXMediaInfoLib.WXMediaInfoDestroy(handle);
                }

                // Errored and any other state that is neither running nor completed close the
                // dialog, after any error dialog has returned. Completed keeps it open for
                // viewing, opening the folder or uploading.
                if (state != WXFFMPEG.ConvertState.Completed && state != WXFFMPEG.ConvertState.Coverting)
                {
                    Close();
                }

            });
        }


        /// <summary>
        /// 清除内存
        /// </summary>
        public void Clear()
        {
            // Detaching before Dispose stops late events from reaching this view model. After the
            // field is set to null, OnMergeStateChanged returns at once and the null-checked
            // commands do nothing.
            if (mergeor != null)
            {
                mergeor.ConvertTick -= OnConvertTick;
                mergeor.MergeStateChanged -= OnMergeStateChanged;
                mergeor.Dispose();
            }
            mergeor = null;
        }



        /// <summary>
        /// Returns a Desktop path named from the current local time in yyyyMMdd_HHmmss form,
        /// followed by " Merge." and the format. For example, format "mp4" gives a name ending in "
        /// Merge.mp4"; the format is appended as given.
        /// </summary>
        private string GetFilePath(string format)
        {
            string savePath = DateTime.Now.ToString("yyyyMMdd_HHmmss");
            return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), savePath + " Merge." + format);
        }
    }
}
