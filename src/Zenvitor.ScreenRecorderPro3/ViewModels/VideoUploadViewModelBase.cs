/*
 * Abstract base for cloud-upload dialog view models. It holds the bindable state (progress, title,
 * status flags, texts, play URL), and nearly every setter raises change notification through Set.
 * Subclasses implement UploadStart, both UploadFailed overloads and the command hooks, and they
 * drive this shared state. The constructor assigns FilePath first, and that setter derives Title.
 * OnCancel adds a cancel statistic for the limit prompts before delegating to DialogViewModel.
 */
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal abstract class VideoUploadViewModelBase : DialogViewModel
    {
        private ILog log = LogManager.GetLogger(typeof(VideoWebEditUploadViewModel));

        public abstract string Tag { get; }
        /// <summary>
        /// Subclasses run the whole attempt here, including the quota check and the upload.
        /// </summary>
        public abstract System.Threading.Tasks.Task UploadStart();
        protected abstract void UploadFailed(ResultStatue resultStatue);
        protected abstract void UploadFailed(AccountService.QuateCheckResult resultStatue, CommUtilities.Services.RecCloud.AccountInfo accountInfo);
        protected abstract void UploadCommandImp();
        protected abstract void URLCommandImpl(object param);

        public virtual bool ShowCloseButton { get; set; } = true;
        public virtual bool ShowStopButton { get; set; } = true;

        /// <summary>
        /// Assigned by the owner. The shown subclass invokes it with null-conditional calls, so
        /// leaving it null is tolerated there.
        /// </summary>
        public Action<bool, string, string> UploadResultMessageHandler { get; set; }
        public ResultStatue ErrorCode { get; protected set; }

    
        private bool showRetryButton = false;
        public string Extention { get; protected set; }
        public override System.Windows.Media.ImageSource Logo
        {
            get
            {
                return  ImageResFileHelper.GetPngImage("reccloud_upload", true);
            }
        }

        public virtual bool ShowRetryButton { get { return showRetryButton; } set { Set(() => ShowRetryButton, ref showRetryButton, value); } }

        private string windowTitle = "";
        public string WindowTitle { get { return windowTitle; } set { Set(() => WindowTitle, ref windowTitle, value); } }
        public double Size { get; protected set; }
        public long Duration { get; protected set; }

        private int progress = 0;
        public int Progress { get { return this.progress; } set { Set(() => Progress, ref progress, value); } }

        private string filePath = "";
        public string FilePath
        {
            get { return this.filePath; }
            // Title is recomputed on every FilePath change, so "C:\rec\demo.mp4" gives "demo" and
            // an empty path gives "". Title has a public setter, so edits survive until FilePath
            // changes again.
            protected set { Set(() => FilePath, ref filePath, value); Title = string.IsNullOrEmpty(filePath) ? "" : System.IO.Path.GetFileNameWithoutExtension(filePath);}
        }

        private string title = "";
        public string Title { get { return this.title; } set { Set(() => Title, ref title, value); } }

        private bool isUploading = false;
        public bool IsUploading { get { return isUploading; } protected set { Set(() => IsUploading, ref isUploading, value); } }

        private bool isCompleted = false;
        public bool IsCompleted { get { return isCompleted; } set { Set(() => IsCompleted, ref isCompleted, value); } }

        private bool isLimited = false;
        /// <summary>
        /// Setting true also forces IsSuccess to false. Setting false leaves IsSuccess as it is.
        /// </summary>
        public bool IsLimited { get { return isLimited; } set { Set(() => IsLimited, ref isLimited, value); if (isLimited) { IsSuccess = false; } } }

        private bool isSuccess = false;
        public bool IsSuccess { get { return isSuccess; } set { Set(() => IsSuccess, ref isSuccess, value); } }

        /// <summary>
        /// A plain property without notification. Its value, such as "storage" or "quantity", forms
        /// the statistics keys in OnCancel and the URL actions.
        /// </summary>
        public string LimitedType { get; set; }

        /// <summary>
        /// Starts as the success text, which stays unless a subclass sets another text.
        /// </summary>
        private string uploadText = Localization.Localization.Get("UploadSuccessful");
        public string UploadText { get { return uploadText; } set { Set(() => UploadText, ref uploadText, value); } }

        private string limitedVip;
        public string LimitedVip { get { return limitedVip; } set { Set(() => LimitedVip, ref limitedVip, value); } }

        private string limitedCancel;
        public string LimitedCancel { get { return limitedCancel; } set { Set(() => LimitedCancel, ref limitedCancel, value); } }

        private string videoPlayUrl = "";
        public string VideoPlayUrl
        {
            get { return this.videoPlayUrl; }
            // The assigned value passes through Urls.GetSpecialLang before storage, so reading it
            // back can return a different string.
            set { value = Urls.GetSpecialLang(value); Set(() =>this.VideoPlayUrl, ref videoPlayUrl, value); }
        }

        /// <summary>
        /// Initialised with an empty delegate so it can be raised without a null check.
        /// </summary>
        public event Action Close = () => { };

        /// <summary>
        /// A public field that defaults to a no-op. Calling it does nothing until a caller assigns
        /// a real generator.
        /// </summary>
        public Action GenerateQRCode = () => { };

        public ICommand URLCommand { get; protected set; }
        public ICommand UploadCommand { get; protected set; }
        public ICommand StopCommand { get; protected set; }

        protected override void OnCancel(object param)
        {
            // A statistic is recorded only when a limit type is set and the parameter's text is
            // exactly "Stop". Null or empty parameters are skipped before ToString is used.
            if (!string.IsNullOrEmpty(this.LimitedType) && param != null && !string.IsNullOrEmpty(param.ToString()) && param.ToString().Equals("Stop"))
            {
                BehaviorStatistics.RealTimeSetDataNew("reccloud_" + LimitedType + "_tip", "cancel");
            }

            base.OnCancel(param);
        }

        public VideoUploadViewModelBase(string filePath, double size, long duration)
        {
            // FilePath is assigned before anything else because its setter also fills Title.
            this.FilePath = filePath;
            this.Size = size;
            this.Duration = duration;
        }
    }
}
