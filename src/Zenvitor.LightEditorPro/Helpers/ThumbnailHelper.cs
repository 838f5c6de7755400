/*
 * Runs an external executable, App.RootDir plus "ffmpeg.exe", as a hidden process with redirected
 * standard error. A single static Process object is reused: Init prepares it on a background task,
 * StartConvert rebuilds it when it is missing, and each call replaces only the arguments before
 * running synchronously.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class ThumbnailHelper
    {
        private static Process ConvertProcess { get; set; }
        private static string executePath
        {
            get
            {
                return App.RootDir + "ffmpeg.exe";
            }
        }
        public static void Init()
        {
            Task.Factory.StartNew(CreateProcess);
        }

        private static void CreateProcess()
        {
            ConvertProcess = new Process();
            ConvertProcess.StartInfo.FileName = executePath;
            ConvertProcess.StartInfo.UseShellExecute = false;
            ConvertProcess.StartInfo.CreateNoWindow = true;
            ConvertProcess.StartInfo.RedirectStandardError = true;
            ConvertProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
        }

        /// <summary>
        /// Blocks until the process exits. True means only that it started and finished without an
        /// exception, while false also clears the process so the next call rebuilds it.
        /// </summary>
        public static bool StartConvert(string arguments)
        {
            try
            {
                if (ConvertProcess == null)
                {
                    CreateProcess();
                }
                ConvertProcess.StartInfo.Arguments = arguments;
                ConvertProcess.Start();
                // Standard error is drained to the end before WaitForExit so that a full
                // redirected pipe cannot stall the child process.
                ConvertProcess.StandardError.ReadToEnd();
                ConvertProcess.WaitForExit();
                return true;

            }
            catch (Exception)
            {
                ConvertProcess = null;
                return false;
            }

        }
    }
}
