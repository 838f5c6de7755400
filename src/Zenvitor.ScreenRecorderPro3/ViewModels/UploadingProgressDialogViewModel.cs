/*
 * Shows the progress of an IUpload in a dialog. The constructor subscribes to the upload's
 * progress and result events; progress feeds Progress, and the result sets the status code. Status
 * 1 is uploading, 2 completed and 3 failed; any other value shows no text. Success closes the
 * window, and failure may offer an upload through a webpage.
 */
using System.Windows.Input;
using log4net;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System.IO;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Properties;
using System.Text;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class UploadingProgressDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// 上传进度，百分比
        /// </summary>
        int progress = 0;
        public int Progress
        {
            get
            {
                return progress;
            }
            set
            {
                Set(ref progress, value);
            }
        }

        bool showUploadInWebpage = false;
        public bool ShowUploadInWebpage
        {
            get { return showUploadInWebpage; }
            set { Set(ref showUploadInWebpage, value); }
        }

        /// <summary>
        /// 上传状态
        /// </summary>
        int status = 0;
        /// <summary>
        /// The text is refreshed through the Status setter, which raises a change for this
        /// property.
        /// </summary>
        public string StatusStr
        {
            get
            {
                switch (status)
                {
                    case 1:
                        return Localization.Localization.Get("Uploading");
                    case 2:
                        return Localization.Localization.Get("Completed");
                    case 3:
                        return Localization.Localization.Get("UploadFailed");
                    default:
                        return "";
                }
            }
        }

        /// <summary>
        /// 源文件的名称
        /// </summary>
        public string FileName
        {
            get
            {
                string strFileName = "";
                if (null != this.upload && !string.IsNullOrEmpty(this.upload.FilePath))
                {
                    strFileName = Path.GetFileName(this.upload.FilePath);

                    // Truncation counts bytes in the system default encoding. For example,
                    // "my_screen_recording.mp4" is 23 bytes and becomes "my_screen_...", while a
                    // 19-byte name is kept whole. Multi-byte characters reach the limit sooner.
                    if (Encoding.Default.GetBytes(strFileName).Length > 20)
                    {
                        strFileName = strFileName.Substring(0, 10);
                        strFileName += "...";
                    }
                    return strFileName;
                }
                return "";
            }
        }

        /// <summary>
        /// The setter raises StatusStr only when the value changes, so repeating a status sends no
        /// notification.
        /// </summary>
        private int Status
        {
            get { return status; }
            set
            {
                if (status != value)
                {
                    status = value;
                    RaisePropertyChanged("StatusStr");
                }
            }
        }

        /// <summary>
        /// 开始上传
        /// </summary>
        public ICommand StartUploadCommand { get; private set; }

        /// <summary>
        /// 停止上传
        /// </summary>
        public ICommand StopUploadCommand { get; private set; }


        /// <summary>
        /// Opens the upload's WebpageToUpload address in the browser.
        /// </summary>
        public ICommand UploadInWebpageCommand { get; private set; }

        /// <summary>
        /// 上传模块
        /// </summary>
        IUpload upload;

        /// <summary>
        /// 构造函数
        /// </summary>
        public UploadingProgressDialogViewModel(IUpload upload)
        {
            // A null upload throws, so the event wiring below and the other members can rely on
            // it.
            this.upload = upload;
            if (null == this.upload)
                throw new System.ArgumentNullException("UploadingProgressDialogViewModel's upload should not be null");

            StartUploadCommand = new RelayCommand(() => StartUploadCommandImp());
            StopUploadCommand = new RelayCommand(() => StopUploadCommandImp());
            UploadInWebpageCommand = new RelayCommand(() =>
            {
                FileManager.OpenWebUrl(upload?.WebpageToUpload);
            });

            //绑定进展回调
            this.upload.UploadingProgressChanged += percent =>
            {
                // Clamps to 0..100.
                Progress = percent > 100 ? 100 : (percent < 0 ? 0 : percent);
            };

            //绑定结果回调
            this.upload.UploadingResultGot += result =>
            {
                // A result of 0 is success: the bound window closes. Any other result is a
                // failure: the dialog stays open and shows the webpage option if the upload
                // supports it.
                Status = result == 0 ? 2 : 3;
                if (Status == 2)
                {
                    this.CloseBoundedWindow();
                }
                else if (Status == 3)
                {
                    ShowUploadInWebpage = upload?.CanUploadInWebpage ?? false;
                }
            };
        }

        /// <summary>
        /// 开始上传
        /// </summary>
        void StartUploadCommandImp()
        {
            // StartUploading returning false marks the upload failed at once; true marks it
            // uploading until the result event arrives.
            var result = upload?.StartUploading();
            if (result.HasValue)
            {
                Status = (result.HasValue && result.Value) ? 1 : 3;
            }
        }

        /// <summary>
        /// 停止上传
        /// </summary>
        void StopUploadCommandImp()
        {
            // Status is not changed here.
            upload?.StopUploading();
        }
    }
}
