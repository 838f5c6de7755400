/*
 * View model behind the recordings list. It loads the shared recording list when built, exposes it
 * as RecFileList, and binds each list action to a handler. Most handlers take the selection the
 * view passes, act on its first RecordAVFile, count the click in the behaviour statistics, and
 * confirm through CheckFileExist that the file is still on disk. They then hand off to helper
 * dialogs and windows, or to RecordAVFileList for deleting, importing and saving renames. Renaming
 * and uploading are two-step: one command flags the view (RenameFileCallback,
 * IsChoosingRecUploadDst), and a later call or command does the work.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.CommUtilities.Native;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class MainListViewModel : ViewModelBase
    {
        private readonly ILog log = LogManager.GetLogger(typeof(MainListViewModel));

        //通知mainlist 重命名文件
        public Action RenameFileCallback;

        /// <summary>
        /// Starts with an empty delegate, so FocusChild can raise it before any view has
        /// subscribed.
        /// </summary>
        public event Action FocusDataGird = delegate { };

        //下标定位通知
        public Action ListIndex = delegate { };
        /// <summary>
        /// Receives the file titles the view should select. The empty default delegate lets the
        /// import code call Invoke without a null check.
        /// </summary>
        public Action<List<string>> CheckItems = delegate { };
        #region Commands

        public ICommand ViewRecFileCommand
        {
            get;
            private set;
        }

        public ICommand CompressRecFileCommand
        {
            get;
            private set;
        }

        public ICommand EditRecFileCommand
        {
            get;
            private set;
        }

        public ICommand ShowUploadRecFileCommand
        {
            get;
            private set;
        }

        public ICommand UploadRecFileCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 删除视频文件
        /// </summary>
        public ICommand DeleteRecFileCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 打开视频文件所在目录
        /// </summary>
        public ICommand OpenRecFolderCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 开始重命名
        /// </summary>
        public ICommand BeginRecEditNameCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 视频的更多管理
        /// </summary>
        public ICommand ManageShowMoreCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 视频的编辑
        /// </summary>
        public ICommand VideoEditingCommand
        {
            get;
            private set;
        }
        /// <summary>
        /// 导入视频
        /// </summary>
        public ICommand ImportVideoCommand
        {
            get;
            private set;
        }

        public ICommand RecEditCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 合并视频
        /// </summary>
        public ICommand MergeVideoCommand { get; private set; }

        #endregion
        public MainListViewModel()
        {
            // Fills the shared collection that RecFileList returns, so the bound list has content
            // before any command can run.
            RecordAVFileList.Load();

            // The list's commands; the list view passes the selected files (an IList) or, for
            // play and upload, a Tuple of the files and the destination.
            ViewRecFileCommand = new RelayCommand<object>(ViewRecFileCommandImpl);
            CompressRecFileCommand = new RelayCommand<object>(CompressRecFileCommandImpl);
            EditRecFileCommand = new RelayCommand<object>(EditRecFileCommandImpl);
            // Uses the parameterless overload, which only opens the destination chooser.
            // UploadRecFileCommand uses the object overload, which does the upload.
            ShowUploadRecFileCommand = new RelayCommand(UploadRecFileCommandImpl);
            UploadRecFileCommand = new RelayCommand<object>(UploadRecFileCommandImpl);
            DeleteRecFileCommand = new RelayCommand<object>(DeleteRecFileCommandImpl);
            OpenRecFolderCommand = new RelayCommand<object>(OpenRecFolderCommandImpl);
            BeginRecEditNameCommand = new RelayCommand<object>(BeginRecEditNameCommandImpl);
            // The only command typed to RecordAVFile. The other parameterised commands take object
            // and sort out the selection themselves.
            ManageShowMoreCommand = new RelayCommand<RecordAVFile>(ManageShowMoreCommandImpl);
            VideoEditingCommand = new RelayCommand<object>(VideoEditingCommandImpl);
            ImportVideoCommand = new RelayCommand(ImportVideoCommandImpl);
            RecEditCommand = new RelayCommand(RecEditCommandImpl);
            MergeVideoCommand = new RelayCommand<object>(MergeVideoCommandImpl);
        }

        #region Implements

        /// <summary>
        /// 通知UI播放文件
        /// </summary>
        void ViewRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_view_mainlist");
            IList selectedItems;
            // Accepts either a bare IList or a Tuple<IList, string>. The tuple's string is not
            // used here. A null or unmatched parameter fails the tuple cast and returns early.
            if (param is IList)
            {
                selectedItems = param as IList;
            }
            else
            {
                Tuple<IList, string> tuple = param as Tuple<IList, string>;
                if (tuple == null || tuple.Item1 == null || tuple.Item1.Count == 0)
                {
                    return;
                }
                selectedItems = tuple.Item1;
            }

            // Only the first selected item is played. If that item is not a RecordAVFile,
            // targetFile is null and every branch below is skipped.
            RecordAVFile targetFile = (selectedItems != null && selectedItems.Count > 0) ?
                selectedItems[0] as RecordAVFile : null;

            // CheckFileExist may show a dialog and drop the entry from the list. Either way, a
            // missing file stops here.
            if (targetFile != null && !CheckFileExist(targetFile))
            {
                return;
            }

            // Recordings must be RecFiles and have CanOperate set. GIFs always open in the
            // system's default handler, whatever the player setting.
            if (targetFile != null && (targetFile.FileProperties == enumFilePropertity.RecFiles) && targetFile.CanOperate)
            {
                if (targetFile.FileExt.ToLower() == "gif")
                {
                    FileManager.OpenLocalUrl(targetFile.FullPath);
                    return;
                }
                // IsCallSystemPlayer chooses between the operating system's default application
                // and the built-in player window. A failed external launch is only logged, so the
                // user sees no message.
                if (AppSettings.IsCallSystemPlayer)
                {
                    try
                    {
                        FileManager.OpenLocalUrl(targetFile?.FullPath);
                    }
                    catch (Exception e)
                    {
                        log.ErrorFormat("Failed to play file, {0}, {1}.", targetFile.FullPath, e.Message);
                    }
                }
                else
                {
                    // The main window goes to the tray before the built-in player window opens.
                    ViewModelLocator.Instance.Main.CloseToTray();
                    VideoPlayWindowHelper.Show(null, targetFile.FullPath, targetFile.Bitrate, targetFile.Fps, true, null);
                }
            }
            else if (targetFile != null && targetFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                // Screenshots open in the default application, with no CanOperate check.
                FileManager.OpenLocalUrl(targetFile.FullPath);
            }
        }

        /// <summary>
        /// 压缩视频
        /// </summary>
        void CompressRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_compress_mainlist");
            IList selectedItems = param as IList;
            RecordAVFile targetFile = (selectedItems != null && selectedItems.Count > 0) ?
                selectedItems[0] as RecordAVFile : null;

            // Screenshots pass regardless of CanOperate, but other files need it. CheckFileExist
            // comes last in the condition, so its missing-file dialog only appears when the other
            // checks already hold.
            if (targetFile != null && ((targetFile.FileProperties == enumFilePropertity.ScreenShotFiles) ||
                targetFile.CanOperate) && CheckFileExist(targetFile))
            {
                // Fps and bitrate are truncated to int for the compress dialog. For example, 29.97
                // fps becomes 29.
                VideoCompressDialogHelper.Show(ViewModelLocator.Instance.Main, targetFile.FullPath, targetFile.RecMode, (int)targetFile.Fps, (int)targetFile.Bitrate, 0L);
            }
        }

        /// <summary>
        /// 视频编辑
        /// </summary>
        void EditRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_mainlist");
            IList selectedItems = param as IList;
            RecordAVFile targetFile = (selectedItems != null && selectedItems.Count > 0) ?
                selectedItems[0] as RecordAVFile : null;

            if (targetFile != null && ((targetFile.FileProperties == enumFilePropertity.ScreenShotFiles) ||
                targetFile.CanOperate) && CheckFileExist(targetFile))
            {
                // GIF files do not open the editor. Instead the page at Urls.BeeCut opens.
                if (targetFile.FileExt.ToLower() == "gif")
                {
                    CommUtilities.Native.Utils.OpenPurcheUrl(Urls.BeeCut);
                    return;
                }

                ViewModelLocator.Instance.Main.CloseToTray();
                VideoEditWindowHelper.Show(null, targetFile.FullPath, targetFile.Bitrate, targetFile.Fps, true, null);
            }
        }

        void VideoEditingCommandImpl(object param)
        {
            IList selectedItems = param as IList;
            RecordAVFile targetFile = (selectedItems != null && selectedItems.Count > 0) ?
                selectedItems[0] as RecordAVFile : null;

            // targetFile is null when nothing is selected, so an empty or non-file selection
            // does nothing.
            if (targetFile != null)
            {
                // Forwards the file path to the command on UIRecOptions. If that command is not
                // set, the null-conditional call does nothing.
                UIRecOptions.Instance.VideoEditingCommand?.Execute(targetFile.FullPath);
            }
        }

        #region 上传录制文件

        /// <summary>
        /// 显示选择上传目标
        /// </summary>
        void UploadRecFileCommandImpl()
        {
            // The view binds to this flag to show the list of upload destinations.
            IsChoosingRecUploadDst = true;
        }

        /// <summary>
        /// 上传录制文件
        /// </summary>
        void UploadRecFileCommandImpl(object param)
        {
            // Cleared before the tuple is checked, so the chooser closes even when nothing ends up
            // being uploaded.
            IsChoosingRecUploadDst = false;
            Tuple<IList, string> tuple = param as Tuple<IList, string>;

            if (tuple == null || tuple.Item1 == null || tuple.Item1.Count == 0)
            {
                return;
            }

            RecordAVFile targetFile = tuple.Item1[0] as RecordAVFile;
            // Audio files always go to "FTP", ignoring the chosen destination, and skip the
            // existence check. Other files need to exist and use the destination in tuple.Item2.
            if (targetFile != null && targetFile.IsAudio)
            {
                VideoFileUploadHelper.UploadRecordAVFile(ViewModelLocator.Instance.Main, targetFile, "FTP");
            }
            else if (targetFile != null && CheckFileExist(targetFile))
            {
                VideoFileUploadHelper.UploadRecordAVFile(ViewModelLocator.Instance.Main, targetFile,
                   tuple.Item2);
            }
        }

        #endregion



        /// <summary>
        /// 删除录制文件
        /// </summary>

        void DeleteRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_delete_mainlist");
            IList selectedItems = param as IList;
            if (selectedItems != null && selectedItems.Count > 0)
            {
                // A single selected item that is not a file ends silently. In a larger selection,
                // non-file items are dropped by the filter further down.
                if (selectedItems.Count == 1 && !(selectedItems[0] is RecordAVFile))
                {
                    return;
                }
                // The stored setting sets the dialog's checkbox, and the dialog writes the user's
                // choice back through ref. The choice is saved to settings only when the user
                // answers Yes.
                bool deleteFromDisk = AppSettings.DeleteFromDisk;
                MessageBoxResult result = MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main,
                    Localization.Localization.Get("DeleteTip"), Localization.Localization.Get("Confirm"),
                    MessageBoxButton.YesNo, MessageBoxImage.Question, ref deleteFromDisk, Localization.Localization.Get("DeleteFromDisk"));

                if (result == MessageBoxResult.Yes)
                {
                    AppSettings.DeleteFromDisk = deleteFromDisk;
                    
                    // Only RecordAVFile items are passed on, together with the flag that tells
                    // RecordAVFileList.Remove whether to delete from disk as well.
                    RecordAVFileList.Remove(selectedItems.Cast<object>().Where(obj => obj is RecordAVFile).Select
                        (obj => obj as RecordAVFile).ToArray(), deleteFromDisk);
                }
            }
        }

        /// <summary>
        /// 打开录制文件目录
        /// </summary>
        void OpenRecFolderCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_open_folder_mainlist");
            IList selectedItems = param as IList;
            RecordAVFile targetFile = (selectedItems != null && selectedItems.Count > 0) ?
                selectedItems[0] as RecordAVFile : null;

            // With a file selected, its folder opens and the file's full path is passed along.
            // With no file selected, the output folder opens with an empty path.
            if (targetFile != null)
            {
                FileDirectoryHelper.OpenDirectory(targetFile.Directory, targetFile.FullPath);
            }
            else
            {
                FileDirectoryHelper.OpenDirectory(AppSettings.OutputSaveDir, "");
            }
        }

        //开始重命名
        void BeginRecEditNameCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_advance_edit_mainlist");
            IList selectedItems = param as IList;
            // Stops unless the first selected item is a RecordAVFile. Only that first item can be
            // renamed.
            if (selectedItems == null || selectedItems.Count == 0 || !(selectedItems[0] is RecordAVFile))
            {
                return;
            }

            RecordAVFile targetFile = selectedItems[0] as RecordAVFile;
            // Recordings need the file on disk and CanOperate, while screenshots only need the
            // file. Because CheckFileExist runs before CanOperate, its dialog can show even for a
            // recording that cannot be operated on. Both branches only raise RenameFileCallback;
            // the view collects the title and then calls RenameRecordAVFile.
            if (targetFile.FileProperties == enumFilePropertity.RecFiles && CheckFileExist(targetFile) &&
                targetFile.CanOperate)
            {
                RenameFileCallback?.Invoke();
            }
            else if (targetFile.FileProperties == enumFilePropertity.ScreenShotFiles && CheckFileExist(targetFile))
            {
                RenameFileCallback?.Invoke();
            }
        }

        /// <summary>
        /// 视频的更多管理
        /// </summary>
        void ManageShowMoreCommandImpl(RecordAVFile file)
        {
            ManageShowMore(file);
        }

        //导入视频
        void ImportVideoCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_import_video_mainlist");
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_mainlist", "1");
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.Filter = "Video Files|*.mp4;*.wmv;*.avi;*.mov;*.mpeg;*.flv;*.vob;*.asf";
            fileDialog.CheckFileExists = true;
            // Multiselect is off, so FileNames holds a single path. The loop below would still
            // handle several.
            fileDialog.Multiselect = false;
            var result = fileDialog.ShowDialog();
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_at_select_mainlist", "1");
            // ShowDialog returns null or false on cancel. The selection statistic has already been
            // sent by then.
            if (result != true)
            {
                return;
            }
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_at_start_mainlist", "1");
            StringBuilder sb = new StringBuilder();
            List<string> list = new List<string>();
            foreach (string s in fileDialog.FileNames)
            {
                try
                {
                    // The title is the last path segment up to its last dot. For example,
                    // C:\v\clip.final.mp4 gives "clip.final". A name with no dot makes Substring
                    // throw, and the catch below ends the import.
                    string[] strings = s.Split('\\').ToArray();
                    string name = strings[strings.Length - 1].Substring(0, strings[strings.Length - 1].LastIndexOf("."));
                    // A title already in the list is counted as a duplicate and skipped, so the
                    // same recording is not listed twice.
                    if (RecFileList.Count(i => i.FileTitle == name) > 0)
                    {
                        if (sb.Length < 1) { sb.Append(name); } else { sb.Append("," + name); }
                        list.Add(name);
                        continue;
                    }
                    RecordAVFile avFile = new RecordAVFile(s, false);
                    int error = 0;
                    // A nonzero error leaves the file out of the list without any message.
                    IntPtr r = WXMediaInfoLib.WXMediaInfoCreateFast(s, ref error);
                    if (error == 0)
                    {
                        long bitrate = WXMediaInfoLib.WXMediaInfoGetVideoBitrate(r);
                        double fps = WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(r);
                        long size = WXMediaInfoLib.WXMediaInfoGetFileSize(r);
                        long duration = WXMediaInfoLib.WXMediaInfoGetFileDuration(r);
                        avFile.Bitrate = bitrate;
                        avFile.Fps = (float)fps;
                        avFile.Size = size;
                        // Integer division drops the remainder. For example, 125400 becomes "125".
                        avFile.Duration = (duration / 1000).ToString();
                        avFile.CanOperate = true;
                        BehaviorStatistics.RealTimeSetDataNew("import_flie_size", avFile.Size.ToString());
                        RecordAVFileList.Add(avFile, false);

                        // The list is re-sorted after each add. CheckItems then passes the new
                        // title so the view selects the imported entry.
                        RecordAVFileList.Sort(SortOrDescByEnum.SortOrdeerByDesc);


                        List<string> selectitem = new List<string>() { avFile.FileTitle };
                        CheckItems.Invoke(selectitem);
                    }
                }
                catch (Exception ex)
                {
                    // Any exception ends the whole import. Remaining files and the duplicate
                    // notice are skipped.
                    log.Error("ImportVideoCommandImpl Error:" + ex.Message);
                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_exception_mainlist", ex.Message);
                    return;
                }
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_success_mainlist", "1");
            }
            if (sb.Length > 0)
            {
                // One notice covers all duplicates. CheckItems then selects the entries that were
                // already in the list.
                MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, string.Format("{0}{1}", Localization.Localization.Get("ImportFileExist"), ""), Localization.Localization.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Information);
                CheckItems.Invoke(list);
            }


        }

        //视频编辑
        void RecEditCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_video_mainlist");
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_edit_video_mainlist", "1");
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.Filter = "Video Files|*.mp4;*.wmv;*.avi;*.mov;*.mpeg;*.flv;*.vob;*.asf";
            fileDialog.CheckFileExists = true;
            fileDialog.Multiselect = false;
            // The picker starts in the output folder. The chosen file goes straight to the editor
            // and is not added to the list.
            fileDialog.InitialDirectory = AppSettings.OutputSaveDir;
            var result = fileDialog.ShowDialog();
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_edit_video_at_select_mainlist", "1");
            if (result != true)
            {
                return;
            }
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_edit_video_at_start_mainlist", "1");
            int error = 0;
            IntPtr r = WXMediaInfoLib.WXMediaInfoCreateFast(fileDialog.FileName, ref error);
            // A nonzero media-info error returns without opening anything or showing a message.
            if (error == 0)
            {
                try
                {
                    long bitrate = WXMediaInfoLib.WXMediaInfoGetVideoBitrate(r);
                    double fps = WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(r);
                    long fieSize = WXMediaInfoLib.WXMediaInfoGetFileSize(r);
                    BehaviorStatistics.RealTimeSetDataNew("import_edit_flie_size", fieSize.ToString());
                    ViewModelLocator.Instance.Main.CloseToTray();
                    VideoEditWindowHelper.Show(null, fileDialog.FileName, bitrate, (float)fps, true, null);
                }
                catch (Exception e)
                {

                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_edit_video_exception_mainlist", e.Message);
                    return;
                }

                BehaviorStatistics.RealTimeSetDataNew("clicks_of_edit_video_success_mainlist", "1");
            }
        }

        /// <summary>
        /// 合并视频
        /// </summary>
        void MergeVideoCommandImpl(object param)
        {
            IList selectedItems = param as IList;
            // First pass: if any selected recording is missing from disk, an error shows. If the
            // user confirms it, every missing entry in the whole list is purged. The merge is
            // abandoned whether or not the user confirms.
            foreach (var obj in selectedItems)
            {
                if (obj != null && obj is RecordAVFile && !File.Exists(((RecordAVFile)obj).FullPath))
                {
                    var result = MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main,
                            string.Format("{0}\n{1}", Localization.Localization.Get("FileNotExsit"), Localization.Localization.Get("FileNotExsitError")),
                            Localization.Localization.Get("Error"), Localization.Localization.Get("OK"), MessageBoxImage.Error);
                    if (result == MessageBoxResult.OK)
                    {
                        // Walks from the end so that RemoveAt on index i does not shift the
                        // entries still to be checked.
                        for (var i = RecordAVFileList.FileList.Count - 1; i > -1; i--)
                        {
                            if (RecordAVFileList.FileList[i] != null && !File.Exists(RecordAVFileList.FileList[i].FullPath))
                                RecordAVFileList.RemoveAt(RecordAVFileList.FileList[i], i);
                        }
                    }
                    return;
                }
            }

            // Unregistered copies outside the WPS and Evviria builds see the trial warning and stop
            // unless the trial allows continuing.
            if (!RegisterMgr.IsRegistered && !App.IsWPS && !App.IsEvviria)
            {
                RegisterMgr.WarnTrial(false, this);
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }

            // Only non-audio RecFiles reach the merge dialog. Other items are dropped silently,
            // and the dialog opens even if none remain.
            if (selectedItems != null && selectedItems.Count > 0)
            {
                List<RecordAVFile> list = new List<RecordAVFile>();
                foreach (var obj in selectedItems)
                {
                    if (obj != null && obj is RecordAVFile && (obj as RecordAVFile).FileProperties == enumFilePropertity.RecFiles && !(obj as RecordAVFile).IsAudio)
                    {
                        list.Add((RecordAVFile)obj);
                    }
                }
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_merge_start_mainlist", "1");
                BehaviorStatistics.RealTimeSetDataNew("merge_file_count", list.Count.ToString());
                VideoMergeDialogHelper.Show(ViewModelLocator.Instance.Main, list, "");
            }
        }

        #endregion

        /// <summary>
        /// 通知UI更新
        /// </summary>
        public void RePropertyChanged(string propertyName)
        {
            // Lets outside code raise a change notification for any property name.
            RaisePropertyChanged(propertyName);
        }

        #region Properties

        /// <summary>
        /// Returns the shared collection itself. Changes made through RecordAVFileList reach the
        /// view through ObservableCollection notifications.
        /// </summary>
        public ObservableCollection<RecordAVFile> RecFileList
        {
            get
            {
                return RecordAVFileList.FileList;
            }
        }
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // RecCloudName depends on the language, so bindings must re-read it when the language
            // changes.
            if (e.PropertyName == nameof(AppSettings.Language))
            {
                RaisePropertyChanged("RecCloudName");
            }
        }
        /// <summary>
        /// 录咖名
        /// </summary>
        public string RecCloudName => AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper() ? "录咖" : "RecCloud";

        /// <summary>
        /// 是否正在选择录制视频上传目标
        /// </summary>
        private bool isChoosingRecUploadDst = false;
        public bool IsChoosingRecUploadDst
        {
            get
            {
                return isChoosingRecUploadDst;
            }
            set
            {
                // Set raises PropertyChanged only when the value actually changes.
                Set(nameof(IsChoosingRecUploadDst), ref isChoosingRecUploadDst, value);
            }
        }
        #endregion


        private bool isCanCompress;
        public bool IsCanCompress
        {
            get
            {
                return isCanCompress;
            }
            set
            {
                Set(nameof(IsCanCompress), ref isCanCompress, value);
            }
        }


        public void FocusChild()
        {
            // Works with no subscribers, because the event starts with an empty delegate.
            this.FocusDataGird();
        }

        #region 重命名文件
        /// <summary>
        /// 重命名文件标题
        /// </summary>
        public void RenameRecordAVFile(object targetFile, string newFileTitle)
        {
            RecordAVFile recordAVFile = targetFile as RecordAVFile;
            bool fileCanOperate = ((recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles) || recordAVFile.CanOperate);
          
            // Renames only when the title is non-empty and different, the file is a screenshot or
            // can be operated on, and it exists on disk. The list is saved only when Rename
            // reports success.
            if (recordAVFile != null && !string.IsNullOrEmpty(newFileTitle) &&
                recordAVFile.FileTitle != newFileTitle && fileCanOperate && CheckFileExist(recordAVFile))
            {
                if (recordAVFile.Rename(newFileTitle))
                {
                    RecordAVFileList.Save();
                }
            }

        }

        #endregion

        #region Methods

        public void ViewRecFile(object param)
        {
            var targetFile = param as RecordAVFile;
            if (targetFile != null)
            {
                // Wraps the single file in a List so it takes the IList branch of the play
                // handler. A parameter that is not a file is ignored.
                ViewRecFileCommandImpl(new List<RecordAVFile> { targetFile });
            }
        }

        /// <summary>
        /// 验证文件是否已经存在
        /// </summary>
        private bool CheckFileExist(RecordAVFile file)
        {
            // An empty path returns false with no dialog. A missing file shows a dialog offering
            // removal; OK drops the entry. Both cases return false.
            if (!string.IsNullOrEmpty(file.FullPath))
            {
                if (File.Exists(file.FullPath))
                {
                    return true;
                }
                else
                {
                    var result = MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main,
                    string.Format("{0}{1}", Localization.Localization.Get("FileNotFound"), ""),
                    Localization.Localization.Get("Error"), Localization.Localization.Get("Remove"), MessageBoxImage.Error);
                    if (result == MessageBoxResult.OK)
                    {
                        RecordAVFileList.Remove(file);
                    }
                }
            }
            return false;
        }

        #endregion

        public void ManageShowMore(RecordAVFile file)
        {
            if (!Account.IsLogged)
            {
                Account.DisplayLogin();
            }

            // Login is checked again after DisplayLogin. The page opens only if the account is
            // logged in by then.
            if (Account.IsLogged)
            {
                var url = Urls.ShowMoreManage;
                // A null file or an empty ShowMoreUrl leaves the base management URL unchanged.
                if (!string.IsNullOrEmpty(file?.ShowMoreUrl))
                {
                    url = AddIdToShowMoreUrl(url, file?.ShowMoreUrl);
                }

                FileManager.OpenWebUrl(url);
            }
        }

        //在管理URL中添加视频的ID
        string AddIdToShowMoreUrl(string manageUrl, string videoUrl)
        {
            try
            {
                // Takes the seven characters after the first "u/". For example, "x/u/AbC1234z"
                // gives "AbC1234", which is added with & if the URL already has a ? and with ?
                // otherwise. Fewer than seven characters make Substring throw; the catch logs it
                // and returns the manage URL unchanged.
                var start = videoUrl.IndexOf("u/");
                if (start >= 0 && start + 2 < videoUrl.Length)
                {
                    var fileId = videoUrl.Substring(start + 2, 7);
                    if (!string.IsNullOrEmpty(fileId))
                    {
                        if (manageUrl.Contains('?'))
                        {
                            manageUrl += string.Format("&uniqid={0}", fileId);
                        }
                        else
                        {
                            manageUrl += string.Format("?uniqid={0}", fileId);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in parsing video url id: {0}, {1}", videoUrl, ex.Message);
            }
            return manageUrl;
        }
    }
}
