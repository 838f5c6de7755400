/*
 * Tracks one file upload. It owns a RecCloudUploader, relays that uploader's progress to its own
 * ProgressChanged callback, and raises UploadStateChanged whenever FileUploadState is assigned.
 * Callers set the title and path through the constructor and read progress and state back from the
 * model.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Oss;
using System;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// 用户多文件上传传模型
    /// </summary>
    public class MultiVideoUploadModel
    {
        /// <summary>
        /// 上传进度ProgressArgs
        /// </summary>
        public Action<MultiVideoUploadModel, ProgressArgs> ProgressChanged { get; set; }

        /// <summary>
        /// 上传状态更改事件
        /// </summary>
        public Action<MultiVideoUploadModel, UploadState> UploadStateChanged { get; set; }

        /// <summary>
        /// Backing field for FileUploadState; writing it directly skips the UploadStateChanged
        /// notification.
        /// </summary>
        private UploadState fileUploadState;

        /// <summary>
        /// 构造
        /// </summary>
        /// <param name="title"></param>
        /// <param name="filePath"></param>
        public MultiVideoUploadModel(string title, string filePath)
        {
            // Reads ServicesConfig.AppInfo, which RecCloudServiceConfig.InitConfig sets, so models
            // should be created after that call.
            RecCloudUploader = new RecCloudUploader(RecCloudServiceConfig.Version, ServicesConfig.AppInfo.AppName);
            //间接传递消息
            RecCloudUploader.ProgressChanged = OnProgressChanged;
            VideoTitle = title;
            VideoFilePath = filePath;
        }

        /// <summary>
        /// 上传器
        /// </summary>
        public RecCloudUploader RecCloudUploader { get; set; }

        /// <summary>
        /// 上传进度
        /// </summary>
        public virtual int ProgressPercentage { get; set; }

        /// <summary>
        /// 上传文件标题
        /// </summary>
        public virtual string VideoTitle { get; set; }

        /// <summary>
        /// 上传文件文件地址
        /// </summary>
        public virtual string VideoFilePath { get; set; }

        /// <summary>
        /// 上传文件信息
        /// </summary>
        public VideoInfo VideoInfo { get; set; }

        /// <summary>
        /// 文件上传状态
        /// </summary>
        public virtual UploadState FileUploadState
        {
            get
            {
                return fileUploadState;
            }
            set
            {
                fileUploadState = value;
                // Fires on every assignment, even when the new state equals the old one.
                UploadStateChanged?.Invoke(this, fileUploadState);
            }
        }

        private void OnProgressChanged(RecCloudUploader sender, ProgressArgs e)
        {
            // Subscribers run before ProgressPercentage is updated, so inside the callback the
            // property still holds the previous value; read e.ProgressPercentage there instead.
            ProgressChanged?.Invoke(this, e);
            ProgressPercentage = e.ProgressPercentage;
        }

        public enum UploadState
        {
            Uploading, Success, Failed
        }
    }
}
