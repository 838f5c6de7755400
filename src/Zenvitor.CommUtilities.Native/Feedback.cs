using System.Collections.Generic;
using System.IO;
using System.Linq;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// Sends the program's log files to support with the user's feedback.
    /// </summary>
    public static class Feedback
    {
        private static readonly List<string> logFiles = new List<string>();

        /// <summary>
        /// Adds a log file to the next feedback; one that is still being written (inUse) is copied
        /// now, so that it can be read while its writer holds it. Missing files are skipped.
        /// </summary>
        public static void AddLogFile(string file, bool inUse = false)
        {
            if (!File.Exists(file))
            {
                return;
            }
            if (inUse)
            {
                string copy = Path.Combine(Path.GetTempPath(), "ZenvitorFeedback", Path.GetFileName(file));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                using (var source = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                using (FileStream target = File.Create(copy))
                {
                    source.CopyTo(target);
                }
                file = copy;
            }
            lock (logFiles)
            {
                if (!logFiles.Contains(file))
                {
                    logFiles.Add(file);
                }
            }
        }

        /// <summary>
        /// Opens the support page, where the user writes the feedback (unless openSupportPage is
        /// false), and uploads the added log files with this device's id. The list is then empty.
        /// </summary>
        public static void SubmitFeedback(bool openSupportPage = true)
        {
            if (openSupportPage)
            {
                Utils.OpenPurcheUrl(CommNative.CommProductInfo.SupportUrl);
            }
            var fields = new List<KeyValue>
            {
                new KeyValue("app_id", CommNative.CommAppInfo.AppID.ToString()),
                new KeyValue("device_id", CommNative.CommAppInfo.GUID),
            };
            lock (logFiles)
            {
                fields.AddRange(logFiles.Select((f, i) => new KeyValue("log" + i, Path.GetFileName(f), f)));
                logFiles.Clear();
            }
            HttpHelper.MutiFormDataPost(Config.ServiceUrl + "feedback", fields).ContinueWith(t => t.Result.Dispose());
        }
    }
}
