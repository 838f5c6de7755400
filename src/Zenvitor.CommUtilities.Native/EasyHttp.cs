using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities
{
    /// <summary>
    /// Downloads a file in the background, reporting progress and completion.
    /// </summary>
    public class EasyHttp
    {
        public class ProgressChangedEventArgs : EventArgs
        {
            public int ProgressPercentage { get; internal set; }

            public long BytesReceived { get; internal set; }

            public long TotalBytesToReceive { get; internal set; }
        }

        public class CompletedEventArgs : EventArgs
        {
            public Exception Error { get; internal set; }

            public string FileName { get; internal set; }
        }

        public delegate void ProgressChangedDelegate(object sender, ProgressChangedEventArgs e);

        public delegate void CompletedDelegate(object sender, CompletedEventArgs e);

        private CancellationTokenSource cancellation;

        /// <summary>
        /// Saves url to path. Without overwrite, a file already at path is kept and completes at
        /// once. completed always runs, with Error set when the download failed, was cancelled or a
        /// callback threw; a partly written file is then deleted.
        /// </summary>
        public void DownloadFileAsync(string url, ProgressChangedDelegate progressChanged, CompletedDelegate completed,
            bool overwrite, string path, bool keepAlive = false, HttpHeaders headers = null)
        {
            cancellation = new CancellationTokenSource();
            CancellationToken token = cancellation.Token;
            Task.Run(async () =>
            {
                var args = new CompletedEventArgs { FileName = path };
                try
                {
                    if (overwrite || !File.Exists(path))
                    {
                        using (HttpResult result = await HttpHelper.Get(url, headers, keepAlive))
                        {
                            if (result.StatusCode != 200)
                            {
                                throw result.Exception ?? new IOException("Download failed: " + result.StatusCode);
                            }
                            Save(result, path, progressChanged, token);
                        }
                    }
                }
                catch (Exception e)
                {
                    args.Error = e;
                }
                completed?.Invoke(this, args);
            });
        }

        private void Save(HttpResult result, string path, ProgressChangedDelegate progressChanged, CancellationToken token)
        {
            var progress = new ProgressChangedEventArgs { TotalBytesToReceive = result.HttpWebResponse.ContentLength };
            var buffer = new byte[81920];
            try
            {
                using (FileStream file = File.Create(path))
                {
                    int read;
                    while ((read = result.Stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        token.ThrowIfCancellationRequested();
                        file.Write(buffer, 0, read);
                        progress.BytesReceived += read;
                        if (progress.TotalBytesToReceive > 0)
                        {
                            progress.ProgressPercentage = (int)(progress.BytesReceived * 100 / progress.TotalBytesToReceive);
                        }
                        progressChanged?.Invoke(this, progress);
                    }
                }
            }
            catch (Exception)
            {
                File.Delete(path);
                throw;
            }
        }

        public void CancelDownload()
        {
            cancellation?.Cancel();
        }
    }
}
