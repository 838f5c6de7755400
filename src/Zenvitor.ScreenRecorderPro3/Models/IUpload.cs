namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>The percent done of an upload.</summary>
    delegate void UploadingProgressChangedHandler(int percent);

    /// <summary>The end of an upload: 0 done, otherwise failed.</summary>
    delegate void UploadingResultGotHandler(int result);

    /// <summary>An upload of FilePath to a site, or the site's own upload page.</summary>
    interface IUpload
    {
        event UploadingProgressChangedHandler UploadingProgressChanged;
        event UploadingResultGotHandler UploadingResultGot;
        string FilePath { get; }
        bool CanUploadInWebpage { get; }
        string WebpageToUpload { get; }
        bool StartUploading();
        void StopUploading();
    }

    /// <summary>Opens the iQIYI upload page; the file is uploaded there.</summary>
    internal class VideoFileToiQIYIUpload : IUpload
    {
        public string FilePath { get; }
        public bool CanUploadInWebpage { get; } = true;
        public string WebpageToUpload { get; } = "https://www.iqiyi.com/";
        public event UploadingProgressChangedHandler UploadingProgressChanged = (a) => { };
        public event UploadingResultGotHandler UploadingResultGot = (a) => { };

        public bool StartUploading()
        {
            FileManager.OpenWebUrl(WebpageToUpload);
            return true;
        }

        public void StopUploading()
        {
        }
    }
}
