/*
 * Keeps a snapshot of running processes keyed by executable path and refreshes it every two
 * seconds on a background task that the static constructor starts. Each refresh builds a new
 * dictionary and swaps it in, and ProcessArray hands callers a copy taken under processListMutex.
 * ProcessListUpdated is raised after each periodic refresh but not after the first one, and the
 * loop ends once Running is set to false. ProcessFileInfo holds one entry and picks a readable
 * label for it.
 */
using Zenvitor.Utils.WinAPI;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class ProgressHelper
    {
        private static object processListMutex = new object();
        private static Dictionary<string, ProcessFileInfo> progressList = new Dictionary<string, ProcessFileInfo>();
        public static bool Running { get; set; } = true;

        public static event EventHandler ProcessListUpdated;

        public static Dictionary<string, ProcessFileInfo> ProcessArray
        {
            get
            {
                lock (processListMutex)
                {
                    return new Dictionary<string, ProcessFileInfo>(progressList);
                }
            }
        }

        public static ProcessFileInfo GetProcessInfoFromFilePath(string filePath)
        {
            // Returns null for an empty path or a file that does not exist. Otherwise the name is
            // the file name without extension, and MainWindowText stays unset.
            if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath)) return null;

            var info = new ProcessFileInfo()
            {
                Path = filePath,
                ProcessName = System.IO.Path.GetFileNameWithoutExtension(filePath)
            };
            try
            {
                // A failed version lookup leaves FileDesc null and still returns the entry.
                info.FileDesc = FileVersionInfo.GetVersionInfo(filePath).FileDescription;
            }
            catch { }
            return info;
        }

        static ProgressHelper()
        {
            // The static constructor runs on first use of any member, even setting Running to
            // false, so the task and its unconditional initial refresh start at that point.
            Task.Factory.StartNew(() => MonitorProcessPro());
        }

        private static void MonitorProcessPro()
        {
            RefreshProcessList();
            while (Running)
            {
                Thread.Sleep(2 * 1000);
                // Re-checking after the sleep skips the refresh and the event when Running was
                // cleared during the wait.
                if (Running)
                {
                    RefreshProcessList();
                    if (ProcessListUpdated != null)
                    {
                        // Raised with a null sender on the monitoring loop's thread, so handlers
                        // that touch UI must marshal themselves.
                        ProcessListUpdated(null, EventArgs.Empty);
                    }
                }
            }
        }

        private static void RefreshProcessList()
        {
            var dic = new Dictionary<string, ProcessFileInfo>();
            var procesInfoArray = Process.GetProcesses();
            foreach (var processInfo in procesInfoArray)
            {
                var filePath = GetProcessFilePath(processInfo);
                // Processes whose path cannot be read are skipped, and when several share a path
                // only the first one enumerated is kept. Keys compare case-sensitively by default.
                if (!string.IsNullOrEmpty(filePath) && !dic.ContainsKey(filePath))
                {
                    string name, title;
                    TryGetProcessInfo(processInfo, out name, out title);

                    dic.Add(filePath, new ProcessFileInfo()
                    {
                        Path = filePath,
                        ProcessName = name,
                        MainWindowText = title,
                        FileDesc = GetProcessFileDescription(filePath)
                    });
                }
            }
            // The rebuilt dictionary, in ascending path order, replaces the old reference in one
            // assignment, so a copy taken in ProcessArray comes from one refresh or the other.
            progressList = dic.OrderBy(p => p.Key).ToDictionary(o => o.Key, o => o.Value);//排序，看起来比较清爽
        }

        private static void TryGetProcessInfo(Process process, out string name, out string mainWindowTitle)
        {
            // Both outputs start empty, so a null process or a failed property read still leaves
            // usable strings; a failure after the name is read keeps the name.
            name = mainWindowTitle = "";
            if (process == null) return;

            try
            {
                name = process.ProcessName;
                mainWindowTitle = process.MainWindowTitle;
            }
            catch { }
        }
        private static string GetProcessFilePath(Process proInfo)
        {
            if (proInfo != null)
            {
                try
                {
                    return Win32.GetProcessPath(proInfo.Id);
                }
                catch
                {
                    //第一次遇到System Idle Process会抛这个异常
                }
            }
            // Also returned for a null process.
            return "";
        }

        private static string GetProcessFileDescription(string filePath)
        {
            if (!string.IsNullOrEmpty(filePath))
            {
                try
                {
                    var versionInfo = FileVersionInfo.GetVersionInfo(filePath);
                    return versionInfo.FileDescription;
                }
                catch
                {
                    //一些进程可能正在启动或者结束，此时会抛异常，直接忽略
                }
            }
            return "";
        }

        /// <summary>
        /// 进程信息
        /// </summary>
        public class ProcessFileInfo
        {
            public string Path { get; set; }
            public string ProcessName { get; set; }
            /// <summary>
            /// 文件描述
            /// </summary>
            public string FileDesc { get; set; }
            /// <summary>
            /// 主窗体标题
            /// </summary>
            public string MainWindowText { get; set; }

            public override string ToString()
            {
                var text = "";
                if (!string.IsNullOrEmpty(MainWindowText))
                {
                    text = MainWindowText;
                }
                else if (!string.IsNullOrEmpty(FileDesc) && !string.IsNullOrWhiteSpace(FileDesc))
                {
                    text = FileDesc;
                }

                if(!string.IsNullOrEmpty(text))
                {
                    // Labels longer than 60 characters keep the first and last 30 with "..."
                    // between; for example, a 100-character title becomes characters 0–29, "...",
                    // then 70–99, 63 characters in all.
                    if (text.Length > 60)
                    {
                        text = text.Substring(0, 30) + "..." + text.Substring(text.Length - 30, 30);
                    }
                    return text;
                }
                // Falls back to ProcessName, which may itself be empty.
                return ProcessName;
            }
        }
    }
}
