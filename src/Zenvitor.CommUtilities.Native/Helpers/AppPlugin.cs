using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.CommUtilities.Services.Http;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native.Helpers
{
    /// <summary>
    /// A program of the catalogue that the host installs and starts. Update asks the product
    /// services for its installer ({"data": {"url"}}), downloads it and runs it silently into the
    /// folder of ExecFile.
    /// </summary>
    public class AppPlugin
    {
        private readonly EasyHttp easyHttp = new EasyHttp();

        public AppPlugin(enumProductID productID, string appType, string execFile, string language, string version, string channel = "")
        {
            ProductID = productID;
            AppType = appType;
            ExecFile = execFile;
            Language = language;
            Version = version;
            Channel = channel;
        }

        public enumProductID ProductID { get; }

        public string AppType { get; }

        public string ExecFile { get; }

        public string Language { get; }

        public string Version { get; }

        public string Channel { get; }

        public event EventHandler OnRequesting;

        public event EasyHttp.ProgressChangedDelegate OnDownloadProgressChanged;

        public event EasyHttp.CompletedDelegate OnDownloadCompleted;

        public event EventHandler OnInstalling;

        public event EventHandler<bool> OnInstallCompleted;

        public event EventHandler<Exception> OnError;

        public async void Update()
        {
            OnRequesting?.Invoke(this, EventArgs.Empty);
            string downloadUrl = null;
            try
            {
                string url = V2.Utils.CombineUrlWithQuery(Config.ServiceUrl + "plugin", new NameValueCollection
                {
                    { "product_id", ((int)ProductID).ToString() },
                    { "app_type", AppType },
                    { "lang", Lang.GetLangCode(Language) },
                    { "version", Version },
                    { "channel", Channel },
                });
                using (HttpResult result = await HttpHelper.Get(url))
                {
                    downloadUrl = (string)(JsonConvert.DeserializeObject<Http.Response>(result.Html ?? "")?.data as JObject)?["url"];
                }
            }
            catch (Exception e)
            {
                OnError?.Invoke(this, e);
                return;
            }
            if (string.IsNullOrEmpty(downloadUrl))
            {
                OnError?.Invoke(this, new Exception("Update failed! the download url is null"));
                return;
            }
            string file = Path.Combine(Path.GetTempPath(), Path.GetFileName(new Uri(downloadUrl).LocalPath));
            easyHttp.DownloadFileAsync(downloadUrl, (s, e) => OnDownloadProgressChanged?.Invoke(s, e), (s, e) =>
            {
                if (e.Error != null)
                {
                    OnError?.Invoke(this, e.Error);
                    return;
                }
                OnDownloadCompleted?.Invoke(s, e);
                Install(e.FileName);
            }, true, file);
        }

        private void Install(string file)
        {
            try
            {
                string installDir = Path.GetDirectoryName(ExecFile);
                Directory.CreateDirectory(installDir);
                OnInstalling?.Invoke(this, EventArgs.Empty);
                using (Process process = Process.Start(file, "/verysilent /DIR=\"" + installDir + "\""))
                {
                    process.WaitForExit();
                }
                OnInstallCompleted?.Invoke(this, File.Exists(ExecFile));
            }
            catch (Exception e)
            {
                OnError?.Invoke(this, e);
            }
            finally
            {
                V2.Utils.DeleteFile(file);
            }
        }

        public void Cancel()
        {
            easyHttp.CancelDownload();
        }
    }
}
