using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Screenshot
{
    /// <summary>An image for the screenshot-sharing site and the details of its page.</summary>
    public class ImageInfo
    {
        public string FileName { get; set; }
        public string Title { get; set; }
        public string Password { get; set; }
        public string Language { get; set; }
        public string Author { get; set; }
    }

    /// <summary>The end of an upload: Error when it failed (or was cancelled), else the page's Url.</summary>
    public class UploadCompletedEventArgs : EventArgs
    {
        public Exception Error { get; set; }
        public string Url { get; set; }
    }

    /// <summary>
    /// Uploads one image to the screenshot-sharing site as a form (image file, title, password,
    /// language, author) through HttpHelper, so ZENVITOR_SERVER sends it to the local stand-in.
    /// The site answers {status, message, data: {url}}; status 200 is success (the local
    /// stand-in's web upload route, stubs/CloudApiServer/WebUploadRoutes.cs, answers so).
    /// </summary>
    public class ScreenshotUploader
    {
        /// <summary>The site's upload address (a placeholder host).</summary>
        public static string UploadUrl { get; set; } = "https://imageshare.example/web/upload";

        private readonly ImageInfo info;
        private volatile bool canceled;

        public ScreenshotUploader(ImageInfo info)
        {
            this.info = info ?? throw new ArgumentNullException(nameof(info));
        }

        public event EventHandler<ProgressChangedEventArgs> OnUploadProgressChanged = (s, e) => { };
        public event EventHandler<UploadCompletedEventArgs> OnUploadFileCompleted = (s, e) => { };

        /// <summary>Starts the upload on a worker thread; the events come from that thread.</summary>
        public void StartUpload()
        {
            Task.Run(() => Upload());
        }

        /// <summary>The upload is not stopped on the wire; its end is reported as cancelled.</summary>
        public void CancelUpload()
        {
            canceled = true;
        }

        private async Task Upload()
        {
            var args = new UploadCompletedEventArgs();
            try
            {
                OnUploadProgressChanged(this, new ProgressChangedEventArgs(0, info));
                var form = new List<KeyValue>
                {
                    new KeyValue("file", System.IO.Path.GetFileName(info.FileName), info.FileName),
                    new KeyValue("title", info.Title ?? ""),
                    new KeyValue("password", info.Password ?? ""),
                    new KeyValue("language", info.Language ?? ""),
                    new KeyValue("author", info.Author ?? ""),
                };
                using (var result = await HttpHelper.MutiFormDataPost(UploadUrl, form))
                {
                    if (result.Exception != null)
                        throw result.Exception;
                    var json = JObject.Parse(result.Html ?? "");
                    if ((int?)json["status"] != 200)
                        throw new InvalidOperationException((string)json["message"] ?? ("Upload refused, HTTP " + result.StatusCode + "."));
                    args.Url = (string)json["data"]?["url"] ?? "";
                }
                if (canceled)
                    throw new OperationCanceledException();
                OnUploadProgressChanged(this, new ProgressChangedEventArgs(100, info));
            }
            catch (Exception e)
            {
                args.Error = e;
            }
            OnUploadFileCompleted(this, args);
        }
    }
}
