/*
 * Drives one recording's upload to RecCloud from a dialog. The constructor subscribes to the
 * uploader's progress and completion events and wires the Stop, URL and Upload commands.
 * UploadCommandImp clears IsCompleted and calls UploadStart, which fetches account info and checks
 * quota before it either starts the upload or sends the quota result to the account-aware
 * UploadFailed overload. OnCompleted records a statistics event, then takes one of three paths
 * (success, file already exists, failure), each setting the shared IsCompleted, IsSuccess and
 * UploadText state the view binds to. URLCommandImpl closes the dialog through CancelCommand
 * before opening or copying a link.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class VideoUploadViewModel : VideoUploadViewModelBase
    {
        private ILog log = LogManager.GetLogger(typeof(VideoUploadViewModel));

        /// <summary>
        /// Both event handlers compare the sender to this field and ignore events from any other
        /// uploader instance.
        /// </summary>
        private RecCloudUploader recCloudUploader;
        private AccountService accountService;

        /// <summary>
        /// Reset to zero on success, on both failure overloads and on stop, and written into the
        /// failure log message.
        /// </summary>
        private int uploadCount = 0;
        private string videoUrl = "";
        private bool isCancel = false;
        private bool isShare = false;
        /// <summary>
        /// The setter passes the value through Urls.GetSpecialLang before storing it, so the stored
        /// URL can differ from the assigned one. Unlike IsCancel, it raises no change notification.
        /// The Copy action puts this value on the clipboard.
        /// </summary>
        public string VideoUrl { get { return videoUrl; } set { value = Urls.GetSpecialLang(value); videoUrl = value; } }

        public override string Tag { get; } = "upload_to_reccloud_play";

        public override System.Windows.Media.ImageSource Logo
        {
            get
            {
                return ImageResFileHelper.GetPngImage("reccloud_upload", true);
            }
        }

        public bool IsCancel { get { return isCancel; } set { Set(() => IsCancel, ref isCancel, value); } }
        public bool IsShare { get { return isShare; } set { Set(() => IsShare, ref isShare, value); } }

        public ICommand StopCommand { get; private set; }

        public VideoUploadViewModel(string filePath, double size, long duration)
            : base(filePath, size, duration)
        {
            WindowTitle = LangEx.Get("SaveToCloud");
            try
            {
                // GetExtension keeps the leading dot, so "demo.mp4" gives ".mp4". If it throws,
                // "unknow" is stored instead, and that value is sent as file_format in the
                // completion statistics.
                this.Extention = System.IO.Path.GetExtension(this.FilePath);
            }
            catch (Exception) { this.Extention = "unknow"; }

            // The handlers are attached before any upload can start, so the first progress and
            // completion events are not missed.
            recCloudUploader = RecCloudUploadService.CreateRecCloudUploader();
            recCloudUploader.ProgressChanged += OnProgressChanged;
            recCloudUploader.Completed += OnCompleted;

            accountService = RecCloudUploadService.CreateRecCloundAccount();

            StopCommand = new RelayCommand(StopCommandImp);
            // The parameter arrives as an object, and URLCommandImpl dispatches on its ToString
            // value.
            URLCommand = new RelayCommand<object>((param) => { URLCommandImpl(param); });
            UploadCommand = new RelayCommand(UploadCommandImp);
        }

        /// <summary>
        /// Runs the quota check first, and starts the upload only when the result is OK.
        /// </summary>
        public async override System.Threading.Tasks.Task UploadStart()
        {
            // The retry button is hidden while the attempt runs. Only the status-based
            // UploadFailed overload turns it back on.
            ShowRetryButton = false;
            // Account info is awaited first because CheckQuateEnough needs it together with the
            // file path. The quantity-limit message also reads its total from it.
            var accountInfo = await accountService.GetAccountInfo(Account.ApiToken, Account.Uid);
            AccountService.QuateCheckResult result = accountService.CheckQuateEnough(this.FilePath, accountInfo);

            if (result == AccountService.QuateCheckResult.OK)
            {
                string lang = Lang.GetLangCode(AppSettings.Language);
                // Only the code "da" is rewritten, to "dk", before it goes into the edit request.
                // Every other language code passes through unchanged.
                lang = lang == "da" ? "dk" : lang;

                VideoEditRequest config = new VideoEditRequest(Title, lang);
                // IsUploading becomes true only after the quota passes, so StopCommandImp calls
                // CancelUpload only for a real upload. OnCompleted sets it back to false.
                IsUploading = true;
                // The outcome is handled in OnCompleted through the Completed event, not through
                // this await.
                await recCloudUploader.DoUpload(Account.ApiToken, Account.Uid, FilePath, config, true, false);
            }
            else
            {
                // ErrorCode records a mapped status, but the message shown comes from the quota
                // overload below, which branches on the raw quota result. ExceedLimitDefault and
                // ExceedFileSize both map to NetworkFailure.
                if (result == AccountService.QuateCheckResult.ExceedQtyLimit)
                {
                    ErrorCode = ResultStatue.Error_FileSizeAndQuantityLimited;
                }
                else if (result == AccountService.QuateCheckResult.ExceedStorageLimit)
                {
                    ErrorCode = ResultStatue.Error_FileSizeAndStorageLimited;
                }
                else if (result == AccountService.QuateCheckResult.ExceedLimitDefault || result == AccountService.QuateCheckResult.ExceedFileSize)
                {
                    ErrorCode = ResultStatue.NetworkFailure;
                }
                else
                {
                    ErrorCode = ResultStatue.ErrorUnknown;
                }
                UploadFailed(result, accountInfo);
            }
        }

        protected void OnProgressChanged(RecCloudUploader sender, ProgressArgs e)
        {
            // Percentages pass straight into Progress, which raises change notification for the
            // progress bar.
            if (sender == recCloudUploader)
            { Progress = e.ProgressPercentage; }
        }

        protected void OnCompleted(RecCloudUploader sender, UploaderResultArgs e)
        {
            if (sender != recCloudUploader)
                return;

            IsCancel = false;
            IsUploading = false;

            // Comma decimal separators are replaced with dots, so a size of 12,5 in a
            // comma-decimal culture is sent as "12.5". source_from is the product ID cast to its
            // enum name and lowercased.
            Dictionary<string, string> dict = new Dictionary<string, string>() {
                { "upload_status", e.ResultStatue.ToString().ToLower() },
                { "file_size", this.Size.ToString().Replace(",", ".") },
                { "file_time", this.Duration.ToString().Replace(",", ".") },
                { "file_format", this.Extention},
                { "source_from", ((CommUtilities.Native.Common.enumProductID)App.ProductInfo.Id).ToString().ToLower() },
                { "user_id", Account.Uid }
            };
            BehaviorStatistics.RealTimeSetDataNew(dict, 293);

            if (e.ResultStatue == ResultStatue.Success)
            {
                UploadText = Localization.Localization.Get("UploadSuccessful");
                // VideoUrl and VideoPlayUrl both take PlayUrl, and each setter applies
                // GetSpecialLang.
                VideoUrl = e.VideoInfo.PlayUrl;

                log.InfoFormat("Uploading successed: {0}, {1}.", FilePath, e.VideoInfo.PlayUrl);
                this.VideoPlayUrl = e.VideoInfo.PlayUrl;
                // Reports success with two empty strings to whatever handler the owner assigned.
                UploadResultMessageHandler?.Invoke(true, "", "");
                uploadCount = 0;

                // Must run after VideoUrl is set, because it stores that URL against the file only
                // when the URL is non-empty.
                UpdateFileInfo();

                IsCompleted = true;
                IsSuccess = true;

                // When IsShare is false, this branch leaves the dialog open showing the success
                // text, unlike the already-exists branch.
                if (IsShare)
                    GenerateQRCode(); //生成二维码
            }
            else if (e.ResultStatue == ResultStatue.Success_FileAlreadyExist)
            {
                // A duplicate on the server is treated as a success, but UploadText is left
                // unchanged here.
                VideoUrl = e.VideoInfo.PlayUrl;
                log.InfoFormat("File repeat: {0}, {1}.", FilePath, e.VideoInfo.PlayUrl);
                this.VideoPlayUrl = e.VideoInfo.PlayUrl;
                UploadResultMessageHandler?.Invoke(true, "", "");
                uploadCount = 0;

                UpdateFileInfo();

                IsCompleted = true;
                IsSuccess = true;

                if (IsShare)
                    GenerateQRCode();
                else
                {
                    // When not sharing, the dialog closes and the existing video opens in the
                    // browser. URLCommandImpl("Open") also runs CancelCommand and builds a
                    // login-carrying URL from VideoPlayUrl.
                    CloseCommand.Execute(null);
                    URLCommandImpl("Open");
                }
            }
            else
            {
                string errorString = e.Message.ToString();
                // ErrorCode is set before UploadFailed so the view and the switch in UploadFailed
                // see the same status.
                ErrorCode = e.ResultStatue;
                // Format index {2} puts uploadCount first in the message, ahead of the path and
                // error text.
                log.InfoFormat("Uploading failed: {2},{0}, {1}.", FilePath, errorString, uploadCount.ToString());
                UploadFailed(ErrorCode);
                log.ErrorFormat("Uploading Finish");
            }
        }

        private void UpdateFileInfo()
        {
            if (!string.IsNullOrEmpty(VideoUrl))
            {
                RecordAVFileList.UpdateShowMoreUrl(FilePath, VideoUrl);
            }
        }
        #region Error Handle

        /// <summary>
        /// Puts the dialog into a completed, failed state with retry offered. Only
        /// Error_FileSizeLimited hides retry. IsShare is cleared, so a later success generates a QR
        /// code only if sharing is set again.
        /// </summary>
        protected override void UploadFailed(ResultStatue resultStatue)
        {
            IsCompleted = true;
            IsSuccess = false;
            ShowRetryButton = true;
            IsShare = false;

            switch (resultStatue)
            {
                case ResultStatue.Error_FileSizeAndStorageLimited:
                // Both limit statuses get the generic failure text here. The detailed limit
                // prompts come only from the quota overload.
                case ResultStatue.Error_FileSizeAndQuantityLimited:
                    this.UploadText = LangEx.Get("UploadFailed");
                    break;

                case ResultStatue.Error_FileSizeLimited:
                    this.UploadText = LangEx.Get("FileSizeLimited");
                    this.ShowRetryButton = false;
                    break;

                case ResultStatue.NetworkFailure:
                    this.UploadText = LangEx.Get("CheckNetwork");
                    break;

                case ResultStatue.ErrorUploadFailed:
                    this.UploadText = LangEx.Get("UploadFailed");
                    break;

                default:
                    this.UploadText = LangEx.Get("UploadFailed2");
                    break;
            }

            this.uploadCount = 0;
        }

        /// <summary>
        /// Handles quota-check failures. ShowRetryButton is not touched, so it stays false from
        /// UploadStart. LimitedType is cleared first so a previous attempt's type does not leak
        /// into statistics keys. Only the storage and quantity cases set IsLimited, which also
        /// forces IsSuccess to false.
        /// </summary>
        protected override void UploadFailed(AccountService.QuateCheckResult resultStatue, CommUtilities.Services.RecCloud.AccountInfo accountInfo)
        {
            IsCompleted = true;
            LimitedType = "";
            IsSuccess = false;
            IsShare = false;

            if (resultStatue == AccountService.QuateCheckResult.ExceedStorageLimit)
            {
                IsLimited = true;
                LimitedType = "storage";
                this.UploadText =LangEx.Get("ReccloudStorageLimited");
                this.LimitedVip = LangEx.Get("UpdateStorageLimit");
                this.LimitedCancel = LangEx.Get("ClearSpace");
            }
            else if (resultStatue == AccountService.QuateCheckResult.ExceedQtyLimit)
            {
                IsLimited = true;
                LimitedType = "quantity";
                // The "{i}" placeholder becomes the account's total quantity. For example, a total
                // of 10 inserts "10" into the message.
                this.UploadText = LangEx.Get("ReccloudQuantityLimited").Replace("{i}", accountInfo.QuantityInfo.Total.ToString());
                this.LimitedVip = LangEx.Get("UpdateQuantityLimit");
                this.LimitedCancel = LangEx.Get("ClearVideos");
            }
            else if (resultStatue == AccountService.QuateCheckResult.ExceedLimitDefault || resultStatue == AccountService.QuateCheckResult.ExceedFileSize)
            {
                this.UploadText = LangEx.Get("CheckNetwork");
            }
            else
            {
                this.UploadText = LangEx.Get("UploadFailed2");
            }

            this.uploadCount = 0;
        }
        #endregion

        #region
        /// <summary>
        /// Cancels the uploader only while an upload is in flight, then closes through
        /// CancelCommand with "Stop". The base OnCancel turns that into a cancel statistic when a
        /// limit type is set.
        /// </summary>
        private void StopCommandImp()
        {
            if (IsUploading)
            {
                recCloudUploader.CancelUpload();
            }
            uploadCount = 0;

            CancelCommand.Execute("Stop");
        }
        protected override void URLCommandImpl(object param)
        {
            // The dialog is closed before any action. The null parameter means OnCancel records no
            // cancel statistic.
            CancelCommand.Execute(null);

            if (param.ToString() == "Open")
            {
                // The play URL is wrapped with the user's uid and token before opening. Open
                // failures are logged, not rethrown.
                string url = CommProductInfo.GetUrlWithLoginInfo(this.VideoPlayUrl, Account.Uid, Account.ApiToken);
                try
                {
                    FileManager.OpenWebUrl(url);
                }
                catch (System.Exception ex)
                {
                    log.Error(ex.Message + this.VideoPlayUrl);
                }
            }
            else if (param.ToString() == "Copy")
            {
                System.Windows.Clipboard.SetDataObject(VideoUrl);
            }
            else if (param.ToString() == "Videos")
            {
                 // The statistics key is built from LimitedType, so the storage limit gives
                 // "reccloud_storage_tip".
                 BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "select_clear_videos");

                string url = CommUtilities.Services.RecCloud.RecCloudUrls.GetUserUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid);
                try
                {
                    FileManager.OpenWebUrl(url);
                }
                catch (System.Exception ex)
                {
                    log.Error(ex.Message);
                }
            }
            else if (param.ToString() == "UpdateVip")
            {
                BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "select_update_vip");

                string url = CommUtilities.Services.RecCloud.RecCloudUrls.GetPurchaseUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid);
                try
                {
                    FileManager.OpenWebUrl(url);
                }
                catch (System.Exception ex)
                {
                    log.Error(ex.Message);
                }
            }
        }

        /// <summary>
        /// async void, so exceptions from UploadStart are not observed by the command. IsCompleted
        /// is cleared first so the view leaves its result state during the attempt.
        /// </summary>
        protected override async void UploadCommandImp()
        {
            this.IsCompleted = false;
            await UploadStart();
        }
        #endregion
    }
}
