/*
 * Provides the IUpload implementations for video files. The Dropbox, Google Drive and Vimeo
 * classes only open the service's web page and report nothing. The FTP and YouTube classes start a
 * Net.Upload.Uploader, pass on its progress as a percentage, and finish by raising
 * UploadingResultGot with 0 for success or 1 for failure. Those two each keep an _isUploding flag
 * that StopUploading checks, and an Uploader property that moves the progress handler to whichever
 * uploader is current. Their static constructors run once per process and set shared state: the
 * FTP credentials in one case and the default YouTube metadata in the other.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.Net.Upload;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using log4net;
using System;
using System.ComponentModel;
using System.IO;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    #region Upload

    class VideoFileToDropboxUpload : IUpload
    {
        /// <summary>
        /// Both events start with an empty handler so they can be invoked without a null check;
        /// this class never raises them.
        /// </summary>
        public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
        public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

        /// <summary>
        /// FilePath, CanUploadInWebpage and WebpageToUpload are never assigned here, so they read
        /// as null, false and null.
        /// </summary>
        public string FilePath { get; }

        public bool CanUploadInWebpage { get; }

        public string WebpageToUpload { get; }

        #region Methods

        public bool StartUploading()
        {
            // Opens the Dropbox home page in the browser and returns true at once; no file is
            // sent, and StopUploading has nothing to stop.
            FileManager.OpenWebUrl("https://www.dropbox.com/home");
            return true;
        }

        public void StopUploading()
        {
        }

        #endregion
    }

    class VideoFileToFtpUpload : IUpload
    {
        #region Assets

        public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
        public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

        #endregion

        #region Members

        private ILog log = LogManager.GetLogger(typeof(VideoFileToFtpUpload));
        /// <summary>
        /// Set once by the constructor; it receives the server URL after a successful upload.
        /// </summary>
        private RecordAVFile _file;
        /// <summary>
        /// 上传工具采用Uploader类进行统一管理
        /// Uploader封装了对上传操作的管理
        /// </summary>
        private Net.Upload.Uploader _uploader;
        /// <summary>
        /// True from just before Uploader.Start until the upload ends, fails to start or is
        /// stopped.
        /// </summary>
        public bool _isUploding;

        #endregion

        #region Properties

        public string FilePath => _file?.FullPath ?? "";

        /// <summary>
        /// Swapping the uploader unsubscribes the handler from the old one and subscribes it to the
        /// new one, so only the current uploader's events reach OnUploadProgressChanged. Assigning
        /// the same instance does nothing.
        /// </summary>
        private Net.Upload.Uploader Uploader
        {
            get { return _uploader; }
            set
            {
                if (_uploader != value)
                {
                    if (_uploader != null)
                        _uploader.UploadProgressChanged -= OnUploadProgressChanged;
                    _uploader = value;
                    if (_uploader != null)
                        _uploader.UploadProgressChanged += OnUploadProgressChanged;
                }
            }
        }

        public bool CanUploadInWebpage { get; }

        public string WebpageToUpload { get; }

        #endregion

        #region Constructor

        public VideoFileToFtpUpload(RecordAVFile file)
        {
            if (file == null)
            {
                // A null file is rejected at construction, so later code can rely on _file being
                // set.
                throw new ArgumentNullException("VideoFileToFtpUpload file should not be null!");
            }
            _file = file;
        }

        #region Upload Service Initializtion

        static VideoFileToFtpUpload()
        {
            // Runs once before first use. It copies the FTP settings into the shared
            // Net.Upload.Credential.FTP and then listens for changes, so every instance uploads
            // with the current settings.
            InitialCredential();
            AppSettings.PropertyChanged += OnAppSettingsChanged;
        }

        private static void InitialCredential()
        {
            Net.Upload.Credential.FTP.Server = AppSettings.UploadFtpUrl;
            Net.Upload.Credential.FTP.Port = AppSettings.UploadFtpPort;
            Net.Upload.Credential.FTP.UserName = AppSettings.UploadFtpUserName;
            Net.Upload.Credential.FTP.Password = AppSettings.UploadFtpPassword;
            Net.Upload.Credential.FTP.RemoteDir = AppSettings.UploadFtpRemoteDir;
        }

        private static void OnAppSettingsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the five FTP settings are mirrored, each on its own change; other property
            // names are ignored.
            switch (e.PropertyName)
            {
                case nameof(AppSettings.UploadFtpUrl):
                    Net.Upload.Credential.FTP.Server = AppSettings.UploadFtpUrl;
                    break;
                case nameof(AppSettings.UploadFtpPort):
                    Net.Upload.Credential.FTP.Port = AppSettings.UploadFtpPort;
                    break;
                case nameof(AppSettings.UploadFtpUserName):
                    Net.Upload.Credential.FTP.UserName = AppSettings.UploadFtpUserName;
                    break;
                case nameof(AppSettings.UploadFtpPassword):
                    Net.Upload.Credential.FTP.Password = AppSettings.UploadFtpPassword;
                    break;
                case nameof(AppSettings.UploadFtpRemoteDir):
                    Net.Upload.Credential.FTP.RemoteDir = AppSettings.UploadFtpRemoteDir;
                    break;
            }
        }
        #endregion

        #endregion

        #region Methods

        public bool StartUploading()
        {
            return UploadFileToFtp();
        }

        public void StopUploading()
        {
            // Stop acts only while an upload is running, so calling it twice or after completion
            // just returns.
            if (_isUploding)
            {
                Uploader?.Stop();
                _isUploding = false;
                log.InfoFormat("Uploading stopped: {0}.", FilePath);
            }
        }

        private bool UploadFileToFtp()
        {
            // A missing file makes StartUploading return false without creating an uploader or
            // raising any event.
            if (_file == null || !File.Exists(_file.FullPath))
            {
                return false;
            }

            // A new uploader is made for every start, and the property setter detaches the
            // previous one's progress handler.
            Uploader = new Net.Upload.Uploader(AppResource.AppIcon);
            try
            {
                // The flag is raised before Start and lowered again if Start throws, so a failed
                // start leaves nothing for StopUploading to stop.
                _isUploding = true;
                Uploader.Start(SupportedWebsite.FTPServer, _file.FullPath, null);
                log.Info(string.Format("Uploading started: {0}.", _file.FullPath));
                return true;
            }
            catch (Exception ex)
            {
                _isUploding = false;
                log.ErrorFormat("Error while starting uploading, {0}, {1}.", _file.FullPath, ex.Message);
                return false;
            }
        }


        private void OnUploadProgressChanged(object sender, UploadProgress e)
        {
            // Success and Failed are final states. The handler is detached directly through the
            // field and the flag is cleared, and on success the URL is stored on the file before
            // result 0 is raised. Every other status passes its percent on as progress.
            if (e.Status == UploadStatus.Success || e.Status == UploadStatus.Failed)
            {
                log.InfoFormat("Uploading finished: {0}, {1}.", FilePath, e.Status.ToString());
                if (_uploader != null)
                {
                    _uploader.UploadProgressChanged -= OnUploadProgressChanged;
                    _uploader = null;
                }

                _isUploding = false;
                if (e.Status == UploadStatus.Success)
                {
                    _file.FtpUrl = e.URL;
                    UploadingResultGot.Invoke(0);
                }
                else
                    UploadingResultGot.Invoke(1);
            }
            else
            {
                UploadingProgressChanged.Invoke(e.Percent);
            }
        }
        #endregion
    }

    class VideoFileToGoogleDriveUpload : IUpload
    {
        /// <summary>
        /// As with the Dropbox class, the events are never raised and the three properties stay at
        /// their defaults.
        /// </summary>
        public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
        public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

        public string FilePath { get; }

        public bool CanUploadInWebpage { get; }

        public string WebpageToUpload { get; }

        #region Methods

        public bool StartUploading()
        {
            // Opens the Google Drive page and returns true; nothing is uploaded from here.
            FileManager.OpenWebUrl("https://drive.google.com/drive/my-drive");
            return true;
        }

        public void StopUploading()
        {
        }

        #endregion
    }

    class VideoFileToVimeoUpload : IUpload
    {
        public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
        public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

        public string FilePath { get; }

        public bool CanUploadInWebpage { get; }

        public string WebpageToUpload { get; }

        #region Methods

        public bool StartUploading()
        {
            // Opens the Vimeo upload page and returns true; nothing is uploaded from here.
            FileManager.OpenWebUrl("https://vimeo.com/upload");
            return true;
        }

        public void StopUploading()
        {
        }

        #endregion
    }
    /// <summary>
    /// 视频文件上传到YouTube
    /// </summary>
    class VideoFileToYouTubeUpload : IUpload
    {
        #region Assets

        /// <summary>
        /// Uploads a video through the shared uploader with YouTube metadata. CanUploadInWebpage is
        /// true and WebpageToUpload points at the site's upload page.
        /// </summary>
        public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
        public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

        #endregion

        #region Members

        private ILog log = LogManager.GetLogger(typeof(VideoFileToYouTubeUpload));

        public bool CanUploadInWebpage { get; } = true;
        /// <summary>
        /// Meta, when set before StartUploading, is used as it is; when it is null, a default built
        /// from the file title and DefaultMeta is used.
        /// </summary>
        public VideoMeta Meta { get; set; }
        public string WebpageToUpload { get; } = "https://www.youtube.com/upload";
        private RecordAVFile _file;
        /// <summary>
        /// 上传工具采用Uploader类进行统一管理
        /// Uploader封装了对上传操作的管理
        /// </summary>
        private Net.Upload.Uploader _uploader;
        public bool _isUploding;

        #endregion

        #region Constructor

        public VideoFileToYouTubeUpload(RecordAVFile file)
        {
            if (file == null)
            {
                throw new ArgumentNullException("VideoFileToYouTubeUpload file should not be null!");
            }
            _file = file;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Loaded once in the static constructor and used only to pick the default category.
        /// </summary>
        private static YouTubeCategory[] youTubeCategories;

        public string FilePath => _file?.FullPath ?? "";

        private Net.Upload.Uploader Uploader
        {
            get { return _uploader; }
            set
            {
                if (_uploader != value)
                {
                    if (_uploader != null)
                        _uploader.UploadProgressChanged -= OnUploadProgressChanged;
                    _uploader = value;
                    if (_uploader != null)
                        _uploader.UploadProgressChanged += OnUploadProgressChanged;
                }
            }
        }

        #endregion

        #region Methods

        public bool StartUploading()
        {
            return UploadFileToYoutube();
        }

        public void StopUploading()
        {
            if (_isUploding)
            {
                Uploader?.Stop();
                _isUploding = false;
                log.InfoFormat("Uploading stopped: {0}.", FilePath);
            }
        }

        #region  Upload Events

        private void OnUploadProgressChanged(object sender, UploadProgress e)
        {
            // On success the URL is stored on the file, result 0 is raised and, if UploadOpenWeb
            // is on, the video page opens. Failed raises 1, and other statuses pass on their
            // percent.
            if (e.Status == UploadStatus.Success || e.Status == UploadStatus.Failed)
            {
                log.InfoFormat("Uploading finished: {0}, {1}.", FilePath, e.Status.ToString());
                if (_uploader != null)
                {
                    _uploader.UploadProgressChanged -= OnUploadProgressChanged;
                    _uploader = null;
                }

                _isUploding = false;
                if (e.Status == UploadStatus.Success)
                {
                    _file.YoutubeUrl = e.URL;
                    UploadingResultGot.Invoke(0);
                    // 打开网页
                    if (AppSettings.UploadOpenWeb)
                    {
                        FileManager.OpenWebUrl(_file.YoutubeUrl);
                    }
                }
                else
                    UploadingResultGot.Invoke(1);
            }
            else
            {
                UploadingProgressChanged.Invoke(e.Percent);
            }
        }

        /// <summary>
        /// 上传视频至youtube上
        /// </summary>
        private bool UploadFileToYoutube()
        {
            // Missing files and audio files are refused with false and no events; audio refusals
            // are logged as warnings.
            if (_file == null || !_file.Exists)
            {
                return false;
            }
            if (_file.IsAudio)
            {
                log.WarnFormat("Audio file not supported by YouTube, {0}.", _file.FullPath);
                return false;
            }

            // The default meta leaves Description and Tag empty and copies the category and public
            // flag from DefaultMeta, which is not public unless changed.
            var meta = Meta;
            if (meta == null)
            {
                meta = new VideoMeta
                {
                    Title = _file.FileTitle,
                    Description = "",
                    //default value
                    Category = VideoFileToYouTubeUpload.DefaultMeta.Category,
                    Tag = "",
                    IsPublic = VideoFileToYouTubeUpload.DefaultMeta.IsPublic,
                };
            }

            // A fresh uploader is made for each start; the flag handling on start and on failure
            // matches the FTP class.
            Uploader = new Net.Upload.Uploader(AppResource.AppIcon);
            try
            {
                _isUploding = true;
                Uploader.Start(SupportedWebsite.YouTube, _file.FullPath, meta);
                log.InfoFormat("Uploading started: {0}.", _file.FullPath);
                return true;
            }
            catch (Exception ex)
            {
                _isUploding = false;
                log.ErrorFormat("Error while starting uploading, {0}, {1}.", _file.FullPath, ex.Message);
                return false;
            }
        }
        #endregion
        #endregion

        #region Manage VideoMeta

        public static VideoMeta DefaultMeta { get; set; }

        static VideoFileToYouTubeUpload()
        {
            // Runs once before first use. Uploads default to not public, and the category list is
            // fetched for the language set at that moment, so a later language change does not
            // reload it.
            DefaultMeta = new VideoMeta();
            DefaultMeta.IsPublic = false;
            LoadYouTubeCategories();
        }

        private static void LoadYouTubeCategories()
        {
            // If the fetch returns null, DefaultMeta.Category keeps its default value. The loop
            // does not stop at a match, so the last category with ID 22 wins.
            youTubeCategories = Net.Upload.Uploader.GetYouTubeCategory(Lang.GetLangCode(AppSettings.Language));
            if (youTubeCategories != null)
            {
                foreach (var cate in youTubeCategories)
                {
                    if (cate != null && cate.ID == 22)
                    {
                        DefaultMeta.Category = cate;
                    }
                }
            }
        }

        #endregion
    }
    #endregion
}
