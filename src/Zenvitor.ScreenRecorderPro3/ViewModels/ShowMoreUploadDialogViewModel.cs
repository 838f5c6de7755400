/*
 * Holds the state of a video upload dialog: the title is derived from the chosen file, and fields
 * for category, description, password, progress and tip visibility are bound to the view. A
 * thumbnail can be extracted on a background task with VideoInfo and handed to
 * VideoInitialImageHandler. Update results and server error text become calls to the result
 * handlers and log entries. They also reset the upload state and, for one error code, set
 * DialogResult to false.
 */
using Zenvitor.CommUtilities;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using log4net;
using MvvmDialogs;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ShowMoreUploadDialogViewModel : DialogViewModel
    {
        #region Logger

        private ILog log = LogManager.GetLogger(typeof(ShowMoreUploadDialogViewModel));

        #endregion

        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("uploadPopTop");

        public override ImageSource Logo { get { return logo; } }

        /// <summary>
        /// 视频播放网址
        /// </summary>
        public string VideoPlayUrl { get; private set; }

        /// <summary>
        /// 视频更新链接
        /// </summary>
        public string VideoUrl { get; private set; }

        private bool isUploading = false;

        /// <summary>
        /// 是否正在上传中
        /// </summary>
        public bool IsUploading
        {
            get { return this.isUploading; }
            private set { Set(nameof(IsUploading), ref this.isUploading, value, false); }
        }

        private int uploadCount = 0;

        /// <summary>
        /// Upload result callback. ParseErrorMessage calls it as (false, message, error code), with
        /// either text possibly empty.
        /// </summary>
        public Action<bool, string, string> UploadResultMessageHandler { get; set; }

        /// <summary>
        /// Called with a success flag and an error message. OnUpdateInfoResult invokes it without a
        /// null check, so it must be assigned before an update result arrives.
        /// </summary>
        public Action<bool, string> UpdateResultMessageHandler { get; set; }

        /// <summary>
        /// Receives the first video frame as an image stream with its width and height, from the
        /// background task started by RequestideoThumb. Nothing here moves the call onto the UI
        /// thread.
        /// </summary>
        public Action<MemoryStream, int, int> VideoInitialImageHandler { get; set; }

        /// <summary>
        /// 文件路径
        /// </summary>
        public string FilePath
        {
            get => filePath;
            // Setting the path sets Title to the file name without folder or extension. For
            // example, recordings\demo.mp4 gives demo, and an empty path gives an empty Title.
            private set
            {
                Set(nameof(FilePath), ref this.filePath, value, false);
                this.Title = string.IsNullOrEmpty(this.filePath) ? "" : Path.GetFileNameWithoutExtension(this.filePath);
                SetDefaultCategory();
                InitTaskInfo();
            }
        }

        private string filePath = "";
        private string title = "";
        private int categoryIndex = -1;
        private string describeStr = "";
        private bool ifNeedPassword = false;
        private bool passwordVisible = false;
        private string passwordStr = "";
        private bool canUpdate = false;
        private bool ifShowTitleTip = false;
        private bool ifShowPasswordTip = false;
        private int progress = 0;

        /// <summary>
        /// 标题
        /// </summary>
        public string Title { get => title; set => Set(nameof(Title), ref this.title, value, false); }

        /// <summary>
        /// 类型序列
        /// </summary>
        public int CategoryIndex { get => categoryIndex; set => Set(nameof(CategoryIndex), ref this.categoryIndex, value, false); }

        /// <summary>
        /// 描述文本
        /// </summary>
        public string DescribeStr { get => describeStr; set => Set(nameof(DescribeStr), ref this.describeStr, value, false); }

        /// <summary>
        /// 视频分类（下表为：Category的序列，显示：value）
        /// </summary>
        public string[] CategoriesShow { get; private set; }

        /// <summary>
        /// 是否需要密码
        /// </summary>
        public bool IfNeedPassword { get => ifNeedPassword; set => Set(nameof(IfNeedPassword), ref this.ifNeedPassword, value, false); }

        /// <summary>
        /// 密码框是否可见
        /// </summary>
        public bool PasswordVisible { get => passwordVisible; set => Set(nameof(PasswordVisible), ref this.passwordVisible, value, false); }

        /// <summary>
        /// 密码字符串
        /// </summary>
        public string PasswordStr { get => passwordStr; set => Set(nameof(PasswordStr), ref this.passwordStr, value, false); }
        
        /// <summary>
        /// 是否允许更新
        /// </summary>
        public bool CanUpdate { get => canUpdate; set => Set(nameof(CanUpdate), ref this.canUpdate, value, false); }

        /// <summary>
        /// 标题重复提示语是否可见
        /// </summary>
        public bool IfShowTitleTip { get => ifShowTitleTip; set => Set(nameof(IfShowTitleTip), ref this.ifShowTitleTip, value, false); }

        /// <summary>
        /// 密码输入不正确提示语是否可见
        /// </summary>
        public bool IfShowPasswordTip { get => ifShowPasswordTip; set => Set(nameof(IfShowPasswordTip), ref this.ifShowPasswordTip, value, false); }

        /// <summary>
        /// 视频上传的进度
        /// </summary>
        public int Progress { get => progress; set => Set(nameof(Progress), ref this.progress, value, false); }

        public ICommand UploadCommand { get; private set; }

        public ICommand UpdateCommand { get; private set; }

        public ICommand StopCommand { get; private set; }

        public ShowMoreUploadDialogViewModel(string filePath)
        {
            // The dialog's file and buttons. The ShowMore upload itself (UploadCommandImp and the
            // rest) has no body in this checkout, and no part serves a ShowMore service.
            FilePath = filePath;
            UploadCommand = new RelayCommand(UploadCommandImp);
            UpdateCommand = new RelayCommand(UpdateCommandImp);
            StopCommand = new RelayCommand(StopCommandImp);
        }

        void StopCommandImp()
        {
            
        }

        void UploadCommandImp()
        {

        }

        void UpdateCommandImp()
        {

        }

        void SetDefaultCategory()
        {

        }

        void InitTaskInfo()
        {

        }

        /// <summary>
        /// Does nothing when FilePath does not name an existing file; otherwise the frame is
        /// extracted off the calling thread.
        /// </summary>
        public void RequestideoThumb()
        {
            if (File.Exists(this.FilePath))
            {
                Task.Factory.StartNew(InterGetVideoThumb);
            }
        }

        void InterGetVideoThumb()
        {
            VideoInfo vi = new VideoInfo(this.FilePath)
            {
                NeedPictureOnInitialize = true,
            };

            // Subscribed before Initialize so that the picture produced during initialization,
            // requested by NeedPictureOnInitialize, is not missed.
            vi.OnVideoInitialImage += (MemoryStream ms, int width, int height) =>
            {
                this.VideoInitialImageHandler?.Invoke(ms, width, height);
            };

            vi.Initialize();
        }

        /// <summary>
        /// Clears the uploading state and re-enables updating whatever the outcome. On success a
        /// non-empty VideoUrl is recorded against the file. On failure the exception message, or an
        /// empty string when there is none, is reported and logged.
        /// </summary>
        void OnUpdateInfoResult(bool ret, Exception e)
        {
            this.IsUploading = false;
            this.CanUpdate = true;

            if (ret)
            {
                if (!string.IsNullOrEmpty(VideoUrl))
                {
                    RecordAVFileList.UpdateShowMoreUrl(this.FilePath, VideoUrl);
                }

                this.UpdateResultMessageHandler.Invoke(true, "");
            }
            else
            {
                this.UpdateResultMessageHandler.Invoke(false, e?.Message ?? "");

                this.log.ErrorFormat("Update info failed: {0}.", e?.Message ?? "");
            }
        }

        void ParseErrorMessage(string msg)
        {
            // Error text may carry a JSON body after other text, so parsing starts at the first
            // {"status" occurrence. For example, a message with a prefix followed by
            // {"status":...} is parsed from that brace. Without that marker the whole text is
            // reported with an empty error code.
            int index = msg.IndexOf("{\"status\"");
            if (index < 0)
            {
                this.UploadResultMessageHandler?.Invoke(false, msg, "");
                return;
            }

            try
            {
                var json = (JObject)JsonConvert.DeserializeObject(msg.Substring(index));

                string ec = json["data"]["error_code"].ToString();
                // Code -101 is reported with no message and closes the dialog with DialogResult
                // false. Any other code is reported with the body's info text.
                if (ec == "-101")
                {
                    this.UploadResultMessageHandler?.Invoke(false, "", ec);

                    this.DialogResult = false;
                }
                else
                {
                    string error = json["info"].ToString();
                    this.UploadResultMessageHandler?.Invoke(false, error, ec);
                }
            }
            catch (Exception e)
            {
                // Malformed JSON or missing data, error_code or info keys end up here. The failure
                // is only logged, and no result handler is called.
                log.InfoFormat("Uploading Exception: {0}.", e.Message);
            }
        }
    }
}
