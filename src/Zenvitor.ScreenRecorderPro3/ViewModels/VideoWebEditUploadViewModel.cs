/*
 * Uploads a recorded file to the cloud editing service and drives the upload dialog's state from
 * the outcome. The constructor creates an edit uploader and an account service and hooks the
 * uploader's progress and completion events. The upload command then runs UploadStart, which
 * fetches account info, checks quota, and either starts the upload or reports a quota failure.
 * Completion arrives through OnCompleted: on success or a duplicate file it closes the dialog and
 * opens the returned page with the account's uid and token attached, and otherwise it passes the
 * status to UploadFailed. LimitedType is set when a quota limit is shown, and it keys the
 * statistics sent by the link commands and by OnClose.
 */
using System;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoWebEditUploadViewModel : VideoUploadViewModelBase
    {
        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(VideoWebEditUploadViewModel));

        /// <summary>
        /// Its events are checked against this field, so only callbacks from this instance change
        /// the dialog's state.
        /// </summary>
        private RecCloudEditUploader recCloudEditUploader;
        private AccountService accountService;

        /// <summary>
        /// Passed unchanged to DoUploadAndGetEditUrl. The constructor overwrites the Recording
        /// default with its type argument.
        /// </summary>
        public EditType recCloudEditType = EditType.Recording;

        /// <summary>
        /// Forwarded as-is to the upload call. It stays empty when the caller passes no id.
        /// </summary>
        private string uniqId = "";

        int uploadCount;

        public override string Tag
        {
            get
            {
                return "upload_to_reccloud_edit";
            }
        }

        public override ImageSource Logo => ImageResFileHelper.GetPngImage("reccloud_upload", true);

        /// <summary>
        /// Goes through Set so that the view is notified when a failure reveals the close button.
        /// </summary>
        public override bool ShowCloseButton { get => showCloseButton; set => Set("ShowCloseButton", ref showCloseButton, value); }

        public override bool ShowStopButton { get; set; }

        private bool showCloseButton;


        public VideoWebEditUploadViewModel(Zenvitor.CommUtilities.Services.RecCloud.EditType type, string filePath, double size, long duration, string uniqId = "")
            :base(filePath, size, duration)
        {
            this.recCloudEditType = type;
            
            this.WindowTitle = LangEx.Get("Upload");
            this.uniqId = uniqId;
          
            // If GetExtension throws on a path it rejects, Extention falls back to a fixed marker
            // so construction does not fail.
            try
            {
                Extention = System.IO.Path.GetExtension(FilePath);
            }
            catch (Exception)
            {
                Extention = "unknow";
            }
            
            
            recCloudEditUploader = RecCloudUploadService.CreateRecRecCloudEditUploader();
            // Both handlers are attached here in the constructor. No upload can start before the
            // upload command runs, so no progress or completion event is missed.
            recCloudEditUploader.ProgressChanged += OnProgressChanged;
            recCloudEditUploader.Completed += OnCompleted;

            accountService = RecCloudUploadService.CreateRecCloundAccount();

            StopCommand = new RelayCommand(StopCommandImp);
            UploadCommand = new RelayCommand(UploadCommandImp);
            URLCommand = new RelayCommand<object>((param) => 
            {
                URLCommandImpl(param);
            });

            return;
        }
        
        public override async System.Threading.Tasks.Task UploadStart()
        {
            // Retry stays hidden while the quota check and upload run. Only
            // UploadFailed(ResultStatue) turns it back on; the quota-failure overload leaves it
            // hidden.
            this.ShowRetryButton = false;

            // A null result (no account info) is reported by CheckQuateEnough as NetworkError.
            AccountInfo accountInfo = await accountService.GetAccountInfo(Account.ApiToken, Account.Uid);

            AccountService.QuateCheckResult checkResult = CheckQuateEnough(accountInfo);

            string targetLang = Lang.GetLangCode(AppSettings.Language);
            // The Danish code "da" is sent as "dk"; every other language code is sent unchanged.
            targetLang = targetLang == "da" ? "dk" : targetLang;

            if (checkResult == AccountService.QuateCheckResult.Enough)
            {
                // IsUploading is set before the await so StopCommandImp can cancel the running
                // upload. OnCompleted clears it.
                this.IsUploading = true;
                await recCloudEditUploader.DoUploadAndGetEditUrl(Account.ApiToken, Account.Uid, FilePath, recCloudEditType, targetLang, true, uniqId, false);
            }
            else
            {
                // Each quota result becomes an error code. NetworkError falls through to the
                // generic check-failed code.
                if (checkResult == AccountService.QuateCheckResult.QuantityNotEnough)
                {
                    ErrorCode = ResultStatue.RecCloudQuateNotEnoughQuantity;
                }
                else if (checkResult == AccountService.QuateCheckResult.StorageNotEnough)
                {
                    ErrorCode = ResultStatue.RecCloudQuateNotEnoughStorage;
                }
                else
                {
                    ErrorCode = ResultStatue.RecCloudQuateCheckFailed;
                }
                UploadFailed(checkResult, accountInfo);
            }
        }

        /// <summary>
        /// Checks quantity first, then storage; the first limit reached decides the result.
        /// Example: Quantity Used 10 of Total 10 gives QuantityNotEnough even if storage is free. A
        /// Total of 0 with Used 0 also counts as not enough, because 0 &gt;= 0.
        /// </summary>
        private AccountService.QuateCheckResult CheckQuateEnough(AccountInfo accountInfo)
        {
            if (accountInfo == null)
            {
                return AccountService.QuateCheckResult.NetworkError;
            }
            else
            {
                //判断数量是否足够
                if (accountInfo.QuantityInfo.Used >= accountInfo.QuantityInfo.Total)
                {
                    return AccountService.QuateCheckResult.QuantityNotEnough;
                }

                //判断磁盘空间是否足够
                //上传文件之前判断磁盘空间是否足够
                if (accountInfo.StorageInfo.Used >= accountInfo.StorageInfo.Total)
                {
                    return AccountService.QuateCheckResult.StorageNotEnough;
                }

                return AccountService.QuateCheckResult.Enough;
            }
        }
        /// <summary>
        /// Copies the uploader's percentage into Progress. Events from any other uploader are
        /// ignored.
        /// </summary>
        protected void OnProgressChanged(RecCloudEditUploader sender, ProgressArgs e)
        {
            if (sender == recCloudEditUploader)
            {
                Progress = e.ProgressPercentage;
            }
        }

        protected void OnCompleted(RecCloudEditUploader sender, EditUploaderResultArgs e)
        {
            if (sender != recCloudEditUploader)
            {
                return;
            }

            IsUploading = false;

            // On success the result handler is notified and the dialog is marked complete and
            // successful. The dialog is closed before the browser is opened.
            if (e.ResultStatue == ResultStatue.Success)
            {
               
                UploadText = Localization.Localization.Get("UploadSuccessful");
                log.InfoFormat("Uploading successed: {0}, {1}.", FilePath, e.JumpUrl);
                if (UploadResultMessageHandler != null)
                {
                    UploadResultMessageHandler(true, "", "");
                }
                uploadCount = 0;

                IsCompleted = true;
                IsSuccess = true;

                CloseCommand.Execute(null);

                // The jump URL is first adjusted for language by GetSpecialLang, then combined
                // with the account uid and token by GetUrlWithLoginInfo.
                string url = Urls.GetSpecialLang(e.JumpUrl);

                string jumpUrl = CommProductInfo.GetUrlWithLoginInfo(url, Account.Uid, Account.ApiToken);

                log.InfoFormat("JumpUrl: {0}.", jumpUrl);

                FileManager.OpenWebUrl(jumpUrl);
            }
            else if (e.ResultStatue == ResultStatue.RecCloudRepeatFile)
            {
                log.InfoFormat("File repeat: {0}, {1}.", FilePath, e.JumpUrl);
                if (UploadResultMessageHandler != null)
                {
                    UploadResultMessageHandler(true, "", "");
                }
                uploadCount = 0;

                IsCompleted = true;
                IsSuccess = true;

                CloseCommand.Execute(null);

                FileManager.OpenWebUrl(CommProductInfo.GetUrlWithLoginInfo(Urls.GetSpecialLang(e.JumpUrl), Account.Uid, Account.ApiToken));
                return;
            }
            else
            {
                String result = e.Message.ToString();
                // Any other status is stored as ErrorCode and handed to UploadFailed, which picks
                // the message and the button states.
                ErrorCode = e.ResultStatue;

                IsSuccess = false;

                log.InfoFormat("Uploading failed: {2},{0}, {1}.", FilePath, result, this.uploadCount.ToString());

                UploadFailed(this.ErrorCode);

                log.ErrorFormat("Uploading Finish");
            }
        }


        /// <summary>
        /// Marks the attempt finished and failed, and shows the close and retry buttons. It then
        /// picks a localized message from the status. Unsupported file type and unsupported file
        /// size hide retry again. Statuses without their own case get the generic UploadFailed2
        /// text.
        /// </summary>
        protected override void UploadFailed(ResultStatue resultStatue)
        {
            IsCompleted = true;
            IsSuccess = false;

            ShowCloseButton = true;
            ShowRetryButton = true;

            switch (resultStatue)
            {
                case ResultStatue.WpsFileCheckFailed:
                    UploadText = LangEx.Get("UploadFailed");
                    break;
                case ResultStatue.RecCloudQuateNotEnoughStorage:
                    UploadText = LangEx.Get("UploadFailed");
                    break;
                case ResultStatue.RecCloudQuateNotEnoughQuantity:
                    UploadText = LangEx.Get("UploadFailed");
                    break;
                case ResultStatue.NetworkError:
                    UploadText = LangEx.Get("CheckNetwork");
                    break;
                case ResultStatue.RecCloudNotSupportedFileType:
                    ShowRetryButton = false;
                    UploadText = LangEx.Get("ExtentionLimited");
                    break;
                case ResultStatue.RecCloudNotSupportedFileSize: 
                    ShowRetryButton = false;
                    UploadText = LangEx.Get("FileSizeLimited");
                    break;
                default:
                    UploadText = LangEx.Get("UploadFailed2");
                    break;
            }

            uploadCount = 0;
        }
        /// <summary>
        /// Handles a failed quota check. accountInfo is only read in the QuantityNotEnough case,
        /// and CheckQuateEnough returns that only for non-null info; NetworkError comes with null
        /// info and reads nothing from it. LimitedType is reset first, so a network error leaves no
        /// old limit kind behind for statistics. Example: with a quantity Total of 50, "{i}" in the
        /// message becomes "50".
        /// </summary>
        protected override void UploadFailed(AccountService.QuateCheckResult resultStatue, AccountInfo accountInfo)
        {
            IsCompleted = true;
            LimitedType = "";
            IsSuccess = false;
            ShowCloseButton = true;

            switch (resultStatue)
            {
                case AccountService.QuateCheckResult.NetworkError:
                    
                    UploadText = LangEx.Get("CheckNetwork");
                    break;
                case AccountService.QuateCheckResult.QuantityNotEnough:
                    IsLimited = true;
                    LimitedType = "quantity";
                    UploadText = LangEx.Get("ReccloudQuantityLimited").Replace("{i}", accountInfo.QuantityInfo.Total.ToString());
                    LimitedVip = LangEx.Get("UpdateQuantityLimit");
                    LimitedCancel = LangEx.Get("ClearVideos");
                    break;
                case AccountService.QuateCheckResult.StorageNotEnough:
                    IsLimited = true;
                    LimitedType = "storage";
                    UploadText = LangEx.Get("ReccloudStorageLimited");
                    LimitedVip = LangEx.Get("UpdateStorageLimit");
                    LimitedCancel = LangEx.Get("ClearSpace");
                    break;
                default:
                    UploadText = Localization.LangEx.Get("UploadFailed2");
                    break;
            }

            uploadCount = 0;
        }

        /// <summary>
        /// Cancels the uploader only while an upload is running. In every case it then runs
        /// CancelCommand with "Stop".
        /// </summary>
        private void StopCommandImp()
        {
            if (this.IsUploading)
            {
                recCloudEditUploader.CancelUpload();
            }
            this.CancelCommand.Execute("Stop");
        }

        /// <summary>
        /// Command handler, hence async void. IsCompleted is cleared before the await so that a
        /// retry starts from an unfinished state.
        /// </summary>
        protected async override void UploadCommandImp()
        {
            IsCompleted = false;
            await UploadStart();
        }

        /// <summary>
        /// Closes the dialog first and then opens a page for the link that was clicked. "Videos"
        /// opens the user page and "UpdateVip" opens the purchase page, both with the token and
        /// uid. The statistics key contains LimitedType, for example "reccloud_quantity_tip".
        /// </summary>
        protected override void URLCommandImpl(object param)
        {
            CancelCommand.Execute(null);
            if (param.ToString() == "Videos")
            {
                BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "select_clear_videos");
                FileManager.OpenWebUrl(CommUtilities.Services.RecCloud.RecCloudUrls.GetUserUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid));
            }
            else if (param.ToString() == "UpdateVip")
            {
                BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "select_update_vip");
                FileManager.OpenWebUrl(CommUtilities.Services.RecCloud.RecCloudUrls.GetPurchaseUrl(Lang.GetLangCode(AppSettings.Language), Account.ApiToken, Account.Uid));
            }
        }

        protected override bool OnClose()
        {
            // The cancel statistic is recorded only when a quota limit was shown, that is when
            // LimitedType is not empty.
            if (!string.IsNullOrEmpty(this.LimitedType))
            {
                BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "cancel");
            }
            return base.OnClose();
        }

    }
}
