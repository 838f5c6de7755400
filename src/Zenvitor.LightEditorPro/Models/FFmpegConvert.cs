/*
 * Runs ffmpeg.exe from the application's base directory as a hidden child process and blocks until
 * it exits. Progress comes from parsing the lines ffmpeg writes to standard error. StartConvert
 * builds the process, attaches the stderr handler through SetConvertProcess, starts it and waits.
 * While it waits, CloseConvert can kill the process held in ConvertProcess. ConvertSource picks
 * which line prefix counts as a progress line. FFpegLog is static, so every instance shares one
 * log, and each StartConvert call resets it.
 */
using System.Diagnostics;
using System;
using System.IO;

namespace Zenvitor.LightEditorPro.Models
{
    public class FFmpegConvert
    {
        #region Property Data
        /// <summary>
        /// Rebuilt on each access from the base directory, so ffmpeg.exe is expected next to the
        /// application binaries.
        /// </summary>
        private string executePath
        {
            get
            {
                return Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe");
            }
        }

        public Process ConvertProcess { get; set; } = null;

        public string ConvertSource { get; set; } = "videoConvert";

        public static string FFpegLog { get; set; } = "";
        #endregion

        #region Format Convert Method
        /// <summary>
        /// Progress is progressStart plus elapsed media seconds times changePersent, truncated to
        /// int; with progressStart 10, changePersent 0.5 and time=00:01:20 the callback gets 10 +
        /// 80 * 0.5 = 50.
        /// </summary>
        public bool StartConvert(string arguments, double progressStart, double changePersent, Action<int> progressChange)
        {
            try
            {
                FFpegLog = "\n";
                ConvertProcess = new Process();
                // Set up FFmpeg process
                ConvertProcess.StartInfo.FileName = executePath;
                ConvertProcess.StartInfo.Arguments = arguments;
                // Redirecting standard error requires UseShellExecute to be false.
                ConvertProcess.StartInfo.UseShellExecute = false;
                ConvertProcess.StartInfo.CreateNoWindow = true;
                ConvertProcess.StartInfo.RedirectStandardError = true;
                ConvertProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;

                // Handle FFmpeg progress data
                SetConvertProcess(ConvertProcess, progressStart, changePersent, progressChange);

                ConvertProcess.Start();
                // The handler has to be attached before asynchronous reading begins, or early
                // progress lines would be missed.
                ConvertProcess.BeginErrorReadLine();

                // Returns true only when ffmpeg exits with code 0. A non-zero exit code or a
                // thrown exception gives false.
                ConvertProcess.WaitForExit();  // 等待进程结束
                int exitCode = ConvertProcess.ExitCode;
                ConvertProcess.Close();
                ConvertProcess.Dispose();

                // Cleared so a later CloseConvert finds nothing to kill.
                ConvertProcess = null;
                return exitCode == 0;
            }
            catch (Exception)
            {
                CloseConvert();
                ConvertProcess = null;
                return false;
            }
        }

        public void CloseConvert()
        {
            try
            {
                // Kill can still throw if the process exits between the check and the call; the
                // empty catch absorbs that.
                if (ConvertProcess != null && !ConvertProcess.HasExited)
                {
                    ConvertProcess.Kill();  // 正确地关闭进程
                }
            }
            catch (Exception)
            {
            }
        }

        private void SetConvertProcess(Process process, double progressStart, double changePersent, Action<int> progressChange)
        {
            if (process != null)
            {
                Console.WriteLine("***********************DataReceived");
                process.ErrorDataReceived += (sender, e) =>
                {
                    try
                    {
                        // A null Data value marks the end of the redirected stream.
                        if (e.Data == null) { return; }
                        Console.WriteLine(e.Data);
                        string data = e.Data.Trim();
                        FFpegLog += (data + "\n");
                        bool qualified = false;
                        // Any other ConvertSource value still logs lines but never reports
                        // progress.
                        if (ConvertSource == "videoConvert" || ConvertSource == "videoCompress")
                        {
                            if (data.StartsWith("frame=")) qualified = true;
                        }
                        else if (ConvertSource == "audioExtract")
                        {
                            if (data.StartsWith("size=")) qualified = true;
                        }

                        if (qualified)
                        {
                            int start = data.IndexOf("time=");
                            int end = data.IndexOf("bitrate=");
                            // Takes the text between "time=" and "bitrate=": from "frame= 120
                            // fps=30 size= 512kB time=00:00:04.00 bitrate=1048.6kbits/s" it yields
                            // "00:00:04.00", which parses to 4 seconds. A line missing either
                            // marker, or a value like N/A, throws and is skipped by the catch.
                            string timeStr = data.Substring(start + 5, end - start - 5);
                            TimeSpan time = TimeSpan.Parse(timeStr.Trim());
                            int scale = (int)(progressStart + time.TotalSeconds * changePersent);
                            // Runs on the thread that reads stderr, not the UI thread.
                            progressChange?.Invoke(scale);
                        }
                    }
                    catch (Exception) { }
                };
            }
        }
        #endregion
    }

}
