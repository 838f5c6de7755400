/*
 * Drives a video export dialog, and can upload the exported file to a cloud account. The
 * constructor subscribes to the converter's progress, state and watermark callbacks.
 * StartConvertCommand first checks the account quota when IsUpload is set, and only then starts
 * the converter. When conversion completes, a plain export adds the result to the edit window. An
 * upload export instead turns IsExport off and starts the upload through OnIsExportChange,
 * InitUploadFile and UploadStart. The uploader's progress and completion events, the two
 * UploadFailed overloads and the URL commands then drive the result view.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.Utilities;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

using AccountInfo = Zenvitor.CommUtilities.Services.RecCloud.AccountInfo;
using Account = Zenvitor.ScreenRecorderPro3.Models.Account;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Common = Zenvitor.CommUtilities.Native.Common;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// View model bound to the export dialog; it owns the converter it was given and, once an
    /// upload starts, the uploader instance.
    /// </summary>
    class VideoExportControlViewModel : ViewModelBase
    {
        ILog log = LogManager.GetLogger(typeof(VideoExportControlViewModel));
        VideoConverter converter;

        double progress;
        /// <summary>
        /// While true, a conversion that ends in any state other than Completed or Coverting closes
        /// the dialog; the upload paths set it false so the dialog stays open to show upload
        /// results.
        /// </summary>
        bool isExport = true;

        bool isConverting;
        bool isCompleted;
        bool isLimited;

        string limitedVip;
        string limitedCancel;

        bool showClose;

        bool showMin = true;
        string exportingText = Localization.Localization.Get("Exporting");

        public bool IsUpload { get; set; } = false;

        public bool IsUploadingInit { get; set; } = false;

        private Visibility uploadVisibility = Visibility.Collapsed;

        /// <summary>
        /// Reset again in the constructor and used only to measure the export time reported to
        /// statistics.
        /// </summary>
        DateTime exportStartTime = DateTime.Now;

        public VideoEditWindowViewModel EditWindowVM { get; set; }

        /// <summary>
        /// Initialised to empty delegates so the events can be raised without a null check, as
        /// CloseCommandImp does with Close.
        /// </summary>
        public event Action MinWindow = delegate { };
        public event Action<string> Close = delegate { };
        public event Action UpdateView = delegate { };
        public ICommand StartConvertCommand { get; private set; }
        public ICommand StopConvertCommand { get; private set; }

        public ICommand ViewFileCommand { get; private set; }
        public ICommand OpenFolderCommand { get; private set; }

        public ICommand RestoreCommand { get; private set; }
        public ICommand MinCommand { get; private set; }

        public ICommand CloseCommand { get; private set; }

        public ICommand UploadCommand { get; private set; }

        public double Progress
        {
            get { return progress; }
            set
            {
                Set(nameof(Progress), ref progress, value);
            }
        }

        public bool IsExport
        {
            get { return isExport; }
            set
            {
                Set(nameof(IsExport), ref isExport, value);
            }
        }

        public bool IsConverting
        {
            get { return isConverting; }
            set
            {
                Set(nameof(IsConverting), ref isConverting, value);
            }
        }

        public bool IsCompleted
        {
            get { return isCompleted; }
            set
            {
                Set(nameof(IsCompleted), ref isCompleted, value);
            }
        }

        public bool IsLimited
        {
            get { return isLimited; }
            set
            {
                Set(nameof(IsLimited), ref isLimited, value);
            }
        }

        /// <summary>
        /// Holds "storage", "quantity" or "" after a quota failure and becomes part of the
        /// statistics key sent by URLCommandImpl.
        /// </summary>
        public string LimitedType { get; set; }

        public string LimitedVip
        {
            get { return limitedVip; }
            set
            {
                Set(nameof(LimitedVip), ref limitedVip, value);
            }
        }

        public string LimitedCancel
        {
            get { return limitedCancel; }
            set
            {
                Set(nameof(LimitedCancel), ref limitedCancel, value);
            }
        }

        public bool ShowClose
        {
            get { return showClose; }
            protected set
            {
                Set(nameof(ShowClose), ref showClose, value);
            }
        }

        public bool ShowMin
        {
            get { return showMin; }
            protected set
            {
                Set(nameof(ShowMin), ref showMin, value);
            }
        }

        public string ExportingText
        {
            get { return exportingText; }
            protected set
            {
                Set(nameof(ExportingText), ref exportingText, value);
            }
        }

        public Visibility UploadVisibility
        {
            get { return uploadVisibility; }
            protected set
            {
                Set(nameof(UploadVisibility), ref uploadVisibility, value);
            }
        }

        public nint HostWindowHandle { get; set; } = IntPtr.Zero;

        /// <summary>
        /// A null converter is tolerated: no events are hooked, and every later converter access
        /// goes through a null check.
        /// </summary>
        public VideoExportControlViewModel(VideoConverter videoConverter)
        {
            exportStartTime = DateTime.Now;
            converter = videoConverter;
            if (converter != null)
            {
                converter.ConvertTick += OnConvertTick;
                converter.ConvertAudioTick += OnAudioConvertTick;
                converter.ConvertStateChanged += OnConvertStateChanged;
                converter.WatermarkFailedCallback = OnWatermarkFailedCallback;
            }
            // Looks up the recording that is the conversion source; when none matches, a default
            // RecordAVFile stands in so the property checks below still run.
            var avFile = RecordAVFileList.FileList.Where(o => o.FullPath == videoConverter?.SrcFile).FirstOrDefault();
            if (avFile == null)
            {
                avFile = new RecordAVFile();
            }
            // Upload is shown only for video recordings that are not audio, and never for the
            // EaseUS, WPS or Evviria builds.
            if (avFile.FileProperties == enumFilePropertity.AVFiles && !avFile.IsAudio)
            {
                if (!App.IsEaseUS && !App.IsWPS && !App.IsEvviria)
                {
                    UploadVisibility = Visibility.Visible;
                }
            }
            StartConvertCommand = new RelayCommand(StartConvertCommandImp);
            StopConvertCommand = new RelayCommand(StopConvertCommandImp);

            ViewFileCommand = new RelayCommand(ViewFileCommandImp);
            OpenFolderCommand = new RelayCommand(OpenFolderCommandImp);

            RestoreCommand = new RelayCommand(RestoreCommandImp);
            MinCommand = new RelayCommand<object>(o => MinCommandImp(o));

            CloseCommand = new RelayCommand(CloseCommandImp);

            UploadCommand = new RelayCommand(UploadCommandImp);
            StopCommand1 = new RelayCommand(StopCommand1Imp);
            URLOpenCommand = new RelayCommand<object>(URLCommandImpOpen);
            URLCopyCommand = new RelayCommand(URLCommandImpCopy);
        }

        private void MinCommandImp(object parameter)
        {
            MinWindow?.Invoke();
        }

        /// <summary>
        /// Close carries FilePath, which is set only in InitUploadFile, so it stays empty for a
        /// plain export.
        /// </summary>
        private void CloseCommandImp()
        {
            Close(FilePath);
        }
        /// <summary>
        /// Hands the exported file to the shared upload helper with the main view model, then
        /// closes this dialog.
        /// </summary>
        private void UploadCommandImp()
        {
            // The exported file, added to the list when the export completed.
            VideoFileUploadHelper.UploadRecordAVFile(ViewModelLocator.Instance.Main, RecordAVFileList.FileList.FirstOrDefault(o => o.FullPath == converter?.DstFile), "ShowMore");
            CloseCommand.Execute(null);
        }

        /// <summary>
        /// Because this is async void, any failure from the account lookup is not returned to the
        /// command caller.
        /// </summary>
        private async void StartConvertCommandImp()
        {
            bool checkConvert = true;
            // In upload mode the quota is checked before converting, so a full account never
            // spends time on a conversion it cannot upload.
            if (IsUpload)
            {
                accountService = RecCloudUploadService.CreateRecCloundAccount();
                var accountInfo = await accountService.GetAccountInfo(Account.ApiToken, Account.Uid);
                var code = accountService.CheckQuateEnough(accountInfo);
                // Each quota result is mapped to a ResultStatue; any non-Ok code other than
                // quantity or storage becomes the common-limit status.
                if (code != AccountService.QuateCheckResult.Ok)
                {
                    if (code == AccountService.QuateCheckResult.QuantityLimited)
                    {
                        ErrorCode = ResultStatue.UploadQuateQuantityLimited;
                    }
                    else if (code == AccountService.QuateCheckResult.StorageLimited)
                    {
                        ErrorCode = ResultStatue.UploadQuateStorageLimited;
                    }
                    else
                    {
                        ErrorCode = ResultStatue.UploadQuateCommonLimited;
                    }
                    checkConvert = false;
                    UploadFailed(code, accountInfo);
                }
            }
            // Stays false only after a failed quota check, and the converter is then never
            // started.
            if (checkConvert)
            {
                converter?.StartConvert();
            }
        }

        /// <summary>
        /// Asks for confirmation only while conversion is running; in any other state StopConvert
        /// is called directly.
        /// </summary>
        private void StopConvertCommandImp()
        {
            if (converter?.State == ConvertState.Coverting)
            {
                if (MessageBoxDialogHelper.Show(EditWindowVM, Localization.Localization.Get("StopExportConfirm"),
                    Localization.Localization.Get("Export"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                {
                    return;
                }
            }
            converter?.StopConvert();
        }

        /// <summary>
        /// Closes the dialog first and hides the edit window while the system player opens the
        /// file.
        /// </summary>
        private void ViewFileCommandImp()
        {
            Close(FilePath);

            if (EditWindowVM != null)
            {
                EditWindowVM.BoundedWindow.Visibility = Visibility.Hidden;
            }
            if (AppSettings.IsCallSystemPlayer)
            {
                try
                {
                    FileManager.OpenLocalUrl(converter?.DstFile);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Failed to play file, {0}, {1}.", converter?.DstFile, ex.Message);
                }

                // With the system player, the edit window is shown again right after the open
                // attempt, even if that attempt threw.
                if (EditWindowVM != null)
                {
                    EditWindowVM.BoundedWindow.Visibility = Visibility.Visible;
                }
            }
            else
            {
                // The built-in player gets the bitrate and frame rate of the converter, or 0 for
                // both when there is no converter.
                var vm = VideoPlayWindowHelper.Show(EditWindowVM, converter?.DstFile, converter != null ? converter.VideoBitrate : 0,
                    converter != null ? converter.VideoFps : 0);
                if (vm != null)
                {
                    vm.EditWindowVM = EditWindowVM;
                }
            }
        }

        private void OpenFolderCommandImp()
        {
            FileDirectoryHelper.OpenDirectory(null, converter?.DstFile);
        }

        private void RestoreCommandImp()
        {
        }

        /// <summary>
        /// Converts a done/total pair to a percentage, e.g. 30 of 120 gives 25.0; a total of 0 or
        /// less leaves Progress unchanged to avoid dividing by zero.
        /// </summary>
        private void OnAudioConvertTick(long arg1, long arg2)
        {
            if (arg2 > 0)
            {
                Progress = (double)arg1 / arg2 * 100.0;
            }
        }

        /// <summary>
        /// The video tick value is taken directly as the percentage.
        /// </summary>
        private void OnConvertTick(long arg)
        {
            Progress = arg;
        }

        /// <summary>
        /// Reads the state once, logs every state except Coverting along with the converter's last
        /// error, then applies UI changes on the dispatcher thread.
        /// </summary>
        private void OnConvertStateChanged()
        {
            if (converter == null)
            {
                return;
            }
            var state = converter.State;
            if (state != ConvertState.Coverting)
            {
                log.ErrorFormat("Video convert state: {0}, {1}.", state.ToString(), converter.LastError);
            }
            if (Application.Current != null)
            {
                // Invoke blocks the converter's calling thread until the UI updates and any error
                // dialog are done.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    IsConverting = state == ConvertState.Coverting;

                    if (state == ConvertState.Errored)
                    {
                        MessageBoxDialogHelper.Show(EditWindowVM, string.Format("{0}\n{1}", Localization.Localization.Get("ExportFailed"), converter.LastError),
                            Localization.Localization.Get("Export"), MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    else if (state == ConvertState.Completed)
                    {
                        // A plain export records the elapsed milliseconds since construction and
                        // adds the output to the edit window's file list.
                        if (!IsUpload)
                        {
                            TimeSpan span = DateTime.Now - exportStartTime;
                            BehaviorStatistics.RealTimeSetDataNew("import_edit_flie_export_time", span.TotalMilliseconds.ToString());
                            IsCompleted = true;
                            ShowClose = true;
                            EditWindowVM.AddVideoFile(converter.DstFile);
                        }
                        else
                        {
                            // In upload mode IsExport is turned off before the check below, so a
                            // completed upload export does not close the dialog and the upload
                            // starts instead.
                            IsCompleted = true;
                            ShowClose = true;
                            IsExport = false;
                            OnIsExportChange();
                        }
                    }

                    // The dialog closes here when a stop or error occurs while still in export
                    // mode; after an error this follows the error dialog.
                    if (IsExport)
                    {
                        if (state != ConvertState.Completed && state != ConvertState.Coverting)
                        {
                            Close(FilePath);
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Called by the converter when the watermark fails; it returns true only if the user
        /// answers Yes, so the converter can decide whether to go on.
        /// </summary>
        private bool OnWatermarkFailedCallback()
        {
            bool ifContinue = false;
            if (Application.Current != null)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ifContinue = (MessageBoxDialogHelper.Show(EditWindowVM, string.Format("{0}",
                        Localization.Localization.Get("WatermarkErrorTip")),
                        Localization.Localization.Get("Export"),
                        MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes);
                });
            }
            // Without a running Application no dialog is shown and false is returned.
            return ifContinue;
        }

        /// <summary>
        /// Invoked with true and two empty strings on success and on a repeated upload; the failure
        /// path does not call it.
        /// </summary>
        public Action<bool, string, string> UploadResultMessageHandler { get; set; }

        public string VideoPlayUrl { get; private set; }
        public string VideoUrl { get; private set; }

        public ResultStatue ErrorCode { get; private set; }

        public double Size { get; private set; }

        public double Duration { get; private set; }

        public string Extention { get; private set; }

        private int uploadProgress;
        public int UploadProgress
        {
            get => uploadProgress; set
            {
                Set(nameof(UploadProgress), ref uploadProgress, value);
            }
        }


        private string filePath = "";

        /// <summary>
        /// Setting the path also derives Title, e.g. a path ending in clip.mp4 gives the title
        /// clip; an empty path gives an empty title.
        /// </summary>
        public string FilePath
        {
            get => filePath;
            private set
            {
                Set(nameof(FilePath), ref filePath, value);
                Title = string.IsNullOrEmpty(filePath) ? "" : Path.GetFileNameWithoutExtension(filePath);
            }
        }

        private string title = "";
        public string Title
        {
            get => title;
            set
            {
                Set(nameof(Title), ref title, value);
            }
        }
        private int categoryIndex = -1;

        public int CategoryIndex
        {
            get => categoryIndex;
            set
            {
                Set(nameof(CategoryIndex), ref categoryIndex, value);
            }
        }

        private bool isUploading;
        public bool IsUploading
        {
            get => isUploading;
            private set
            {
                Set(nameof(IsUploading), ref isUploading, value);
            }
        }

        private bool canUpdate;
        public bool CanUpdate
        {
            get => canUpdate;
            set
            {
                Set(nameof(CanUpdate), ref canUpdate, value);
            }
        }

        private bool isUploadCompleted;
        public bool IsUploadCompleted
        {
            get => isUploadCompleted;
            set
            {
                Set(nameof(IsUploadCompleted), ref isUploadCompleted, value);
            }
        }

        private Visibility uRLCommadVisibility;
        public Visibility URLCommadVisibility
        {
            get => uRLCommadVisibility;
            set
            {
                Set(nameof(URLCommadVisibility), ref uRLCommadVisibility, value);
            }
        }

        private string uploadText = Localization.Localization.Get("UploadSuccessful");
        public string UploadText
        {
            get => uploadText;
            set
            {
                Set(nameof(UploadText), ref uploadText, value);
            }
        }

        private int uploadCount = 0;

        private RecCloudUploader recCloudUploader;

        private AccountService accountService;

        public ICommand StopCommand1 { get; private set; }

        public ICommand URLOpenCommand { get; private set; }

        public ICommand URLCopyCommand { get; private set; }

        /// <summary>
        /// IsUploadingInit guards against starting a second upload for the same export; OnCompleted
        /// clears it again.
        /// </summary>
        private void OnIsExportChange()
        {
            if (IsUpload && !IsUploadingInit)
            {
                IsUploadingInit = true;
                // 执行导出成功后的上传操作
                Application.Current.Dispatcher.Invoke(async () =>
                {
                    await InitUploadFile(converter?.DstFile);
                });
            }
        }

        /// <summary>
        /// Reads size, duration and extension for statistics, then creates the uploader, hooks its
        /// events and begins uploading.
        /// </summary>
        private async Task InitUploadFile(string filePath)
        {
            // 初始化获取文件信息
            int nError = 0;
            // When the media info call reports a nonzero error, Size, Duration and Extention keep
            // their earlier values and the upload still goes ahead.
            var fileInfo = WXMediaInfoLib.WXMediaInfoCreateFast(filePath, ref nError);
            if (nError == 0)
            {
                var dwFileSize = WXMediaInfoLib.WXMediaInfoGetFileSize(fileInfo);
                var duration = WXMediaInfoLib.WXMediaInfoGetFileDuration(fileInfo);
                // Bytes to megabytes, rounded to four places, e.g. 5242880 bytes gives 5.0.
                double fileSize = Math.Round(dwFileSize * 1.0 / 1024 / 1024, 4);
                Size = fileSize;
                // The library value is divided by 1000, e.g. 90500 becomes 90.5 seconds.
                Duration = duration / 1000.0;

                Extention = Path.GetExtension(filePath).ToLower();

                WXMediaInfoLib.WXMediaInfoDestroy(fileInfo);
            }

            // FilePath must be set before UploadStart, which uploads FilePath and uses the Title
            // derived from it.
            FilePath = filePath;
            // A new uploader replaces any earlier one; the sender checks in the handlers ignore
            // events from a replaced instance.
            recCloudUploader = RecCloudUploadService.CreateRecCloudUploader();
            recCloudUploader.ProgressChanged += OnProgressChanged;
            recCloudUploader.Completed += OnCompleted;

            await UploadStart();
        }

        /// <summary>
        /// Public so the upload can be started again with the same uploader and file path.
        /// </summary>
        public async Task UploadStart()
        {
            IsUploading = true;

            string langCode = Lang.GetLangCode(AppSettings.Language);
            // The language code is sent with the title, and "da" is replaced with "dk" for the
            // upload request.
            langCode = langCode == "da" ? "dk" : langCode;

            var request = new VideoEditRequest(Title, langCode);
            await recCloudUploader.DoUpload(Account.ApiToken, Account.Uid, FilePath, request);
        }

        /// <summary>
        /// Progress from any uploader other than the current one is ignored.
        /// </summary>
        private void OnProgressChanged(RecCloudUploader sender, Zenvitor.CommUtilities.Services.Oss.ProgressArgs e)
        {
            if (sender == recCloudUploader)
            {
                UploadProgress = e.ProgressPercentage;
            }

        }

        //当上传完成后
        private void OnCompleted(RecCloudUploader sender, UploaderResultArgs e)
        {
            // Events from a replaced uploader are dropped before any state or statistics change.
            if (sender != recCloudUploader)
            {
                return;
            }
            IsUploading = false;
            // Decimal commas are replaced with dots, so a size that formats as 5,1234 under some
            // cultures is sent as 5.1234.
            Dictionary<string, string> dictionaryData = new Dictionary<string, string>
            {
                {"upload_status", e.ResultStatue.ToString().ToLower()},
                {"file_size", (Size.ToString()).Replace(",", ".")},
                {"file_time", (Duration.ToString()).Replace(",", ".")},
                {"file_format", (Extention)},
                {"source_from", ((Common.enumProductID)App.ProductInfo.Id).ToString().ToLower()},
                {"user_id", Account.Uid},
            };
            // Statistics are sent on the uploader's calling thread, before the UI work is
            // dispatched.
            BehaviorStatistics.RealTimeSetDataNew(dictionaryData, 293);

            // The UI changes run on the dispatcher because uploader events can arrive from another
            // thread.
            Application.Current.Dispatcher.Invoke(() =>
            {
                if (e.ResultStatue == ResultStatue.Success)
                {
                    VideoUrl = e.VideoInfo.PlayUrl;
                    CanUpdate = true;
                    log.InfoFormat("Uploading successed: {0}, {1}.", filePath, e.VideoInfo.PlayUrl);
                    VideoPlayUrl = e.VideoInfo.PlayUrl;
                    UploadResultMessageHandler?.Invoke(true, "", "");
                    uploadCount = 0;

                    ErrorCode = e.ResultStatue;
                    IsUploadCompleted = true;
                    URLCommadVisibility = Visibility.Visible;
                }
                else if (e.ResultStatue == ResultStatue.Repeat)
                {
                    // A file already on the server counts as a success for the handler, but
                    // CanUpdate, ErrorCode and the URL buttons are left unchanged.
                    VideoUrl = e.VideoInfo.PlayUrl;
                    log.InfoFormat("File repeat: {0}, {1}.", filePath, e.VideoInfo.PlayUrl);
                    VideoPlayUrl = e.VideoInfo.PlayUrl;
                    UploadResultMessageHandler?.Invoke(true, "", "");
                    uploadCount = 0;

                    IsUploadCompleted = true;
                }
                else
                {
                    // Failure stores the status and lets UploadFailed choose the message text.
                    CanUpdate = false;
                    string msg = e.Message.ToString();
                    ErrorCode = e.ResultStatue;
                    log.InfoFormat("Uploading failed: {2},{0}, {1}.", filePath, msg, uploadCount.ToString());
                    UploadFailed(ErrorCode);
                    log.ErrorFormat("Uploading Finish");
                }
            });
            // Cleared after the dispatched work returns, so OnIsExportChange can start a new
            // upload.
            IsUploadingInit = false;
        }

        /// <summary>
        /// Shows the upload failure view; a network error and an SDK failure each get their own
        /// message, and every other status shares one general message.
        /// </summary>
        private void UploadFailed(ResultStatue resultStatue)
        {
            IsUploadCompleted = true;
            URLCommadVisibility = Visibility.Collapsed;
            ShowClose = true;

            if (resultStatue == ResultStatue.NetworkError)
            {
                UploadText = Localization.LangEx.Get("CheckNetwork");
            }
            else if (resultStatue == ResultStatue.SdkUploadFail)
            {
                UploadText = Localization.LangEx.Get("UploadFailed");
            }
            else
            {
                UploadText = Localization.LangEx.Get("UploadFailed2");
            }
            uploadCount = 0;
        }

        /// <summary>
        /// Shows the quota failure before any conversion, on the dispatcher because the caller
        /// resumes after an await.
        /// </summary>
        private void UploadFailed(AccountService.QuateCheckResult resultStatue, AccountInfo accountInfo)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                IsExport = false;
                IsUploadCompleted = true;
                // Cleared first so that a common-limit failure leaves no stale storage or quantity
                // type for the statistics key.
                LimitedType = "";
                URLCommadVisibility = Visibility.Collapsed;
                ShowClose = true;
                if (resultStatue == AccountService.QuateCheckResult.StorageLimited)
                {
                    IsLimited = true;
                    LimitedType = "storage";
                    UploadText = Localization.LangEx.Get("ReccloudStorageLimited");
                    LimitedVip = Localization.LangEx.Get("UpdateStorageLimit");
                    LimitedCancel = Localization.LangEx.Get("ClearSpace");
                }
                else if (resultStatue == AccountService.QuateCheckResult.QuantityLimited)
                {
                    IsLimited = true;
                    LimitedType = "quantity";
                    // The placeholder {i} is replaced with the account's total quantity, e.g. a
                    // total of 10 puts 10 in its place.
                    UploadText = Localization.LangEx.Get("ReccloudQuantityLimited").Replace("{i}", accountInfo.QuantityInfo.Total.ToString());
                    LimitedVip = Localization.LangEx.Get("UpdateQuantityLimit");
                    LimitedCancel = Localization.LangEx.Get("ClearVideos");
                }
                else
                {
                    UploadText = Localization.LangEx.Get("UploadFailed2");
                }
                uploadCount = 0;
            });
        }

        /// <summary>
        /// Cancels only an upload that is running, then closes the dialog in every case.
        /// </summary>
        private void StopCommand1Imp()
        {
            if (IsUploading)
            {
                recCloudUploader.CancelUpload();
            }
            uploadCount = 0;
            CloseCommand.Execute(null);
        }

        /// <summary>
        /// The command parameter picks the action, such as Open, Videos or UpdateVip, which
        /// URLCommandImpl matches as text.
        /// </summary>
        private void URLCommandImpOpen(object param)
        {
            URLCommandImpl(param.ToString());
        }
        private void URLCommandImpCopy()
        {
            URLCommandImpl("Copy");
        }
        /// <summary>
        /// The dialog is closed first and the chosen action runs afterward; a parameter matching
        /// none of the four texts only closes it.
        /// </summary>
        private void URLCommandImpl(object param)
        {
            CloseCommand.Execute(null);
            if (param.ToString() == "Open")
            {
                // The play URL is opened with the account's login details added, so the browser
                // opens the video under that account.
                FileManager.OpenWebUrl(CommProductInfo.GetUrlWithLoginInfo(VideoPlayUrl, Account.Uid, Account.ApiToken));
            }
            else if (param.ToString() == "Copy")
            {
                Clipboard.SetDataObject(VideoUrl);
            }
            else if (param.ToString() == "Videos")
            {
                // The statistics key includes LimitedType, e.g. reccloud_storage_tip after a
                // storage-limit failure.
                BehaviorStatistics.RealTimeSetDataNew($"reccloud_{LimitedType}_tip", "select_clear_videos");
                FileManager.OpenWebUrl(CommUtilities.Services.RecCloud.RecCloudUrls.GetUserUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid));
            }
            else if (param.ToString() == "UpdateVip")
            {
                BehaviorStatistics.RealTimeSetDataNew($"reccloud_{LimitedType}_tip", "select_update_vip");
                FileManager.OpenWebUrl(CommUtilities.Services.RecCloud.RecCloudUrls.GetPurchaseUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid));
            }
        }
    }
}
