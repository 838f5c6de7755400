/*
 * Keeps a snapshot of running processes keyed by executable path, refreshed on a background task.
 * The static constructor starts that task on first use of the class. It refreshes at once, then
 * every 2 seconds while Running is true, raising ProcessListUpdated after each later refresh. The
 * event is raised on that background thread, not the UI thread. Readers get a copy through
 * ProcessArray, taken under processListMutex. A refresh builds a new dictionary and swaps the
 * reference at the end, so the shared dictionary is never edited in place.
 */
using System;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Collections.Generic;
using Zenvitor.Utils.WinAPI;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class ProgressHelper
    {
        #region public members
        public class ProcessFileInfo
        {
            public string Path { get; set; }
            public string ProcessName { get; set; }
            public string FileDesc { get; set; }
            public string MainWindowText { get; set; }
            /// <summary>
            /// Chooses the label in this order: main window title, a non-blank file description,
            /// then process name. Text over 60 characters keeps its first and last 30 around "...";
            /// a 75-character title becomes 63 characters.
            /// </summary>
            public override string ToString()
            {
                string displayText = "";
                // A whitespace-only window title still wins here, since only null or empty is
                // checked.
                if (!string.IsNullOrEmpty(MainWindowText))
                {
                    displayText = MainWindowText;
                }
                else if (!string.IsNullOrEmpty(FileDesc) && !string.IsNullOrWhiteSpace(FileDesc))
                {
                    displayText = FileDesc;
                }
                if (!string.IsNullOrEmpty(displayText))
                {
                    if (displayText.Length > 60)
                    {
                        displayText = displayText.Substring(0, 30) + "..." + displayText.Substring(displayText.Length - 30, 30);
                    }
                    return displayText;
                }
                return ProcessName;
            }
        }

        /// <summary>
        /// Every get returns a new dictionary, so callers can iterate or change it without touching
        /// the list the monitor replaces.
        /// </summary>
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

        public static event EventHandler ProcessListUpdated;
        #endregion

        #region private members
        /// <summary>
        /// Guards the copy made in ProcessArray.
        /// </summary>
        private static object processListMutex = new object();
        private static Dictionary<string, ProcessFileInfo> progressList = new Dictionary<string, ProcessFileInfo>();
        #endregion

        #region publci methods
        /// <summary>
        /// Setting this false ends the monitor loop, and the static constructor is its only
        /// starter, so it does not restart.
        /// </summary>
        public static bool Running { get; set; } = true;
        /// <summary>
        /// A static constructor runs once, on first access to the class, so exactly one monitor
        /// task is started.
        /// </summary>
        static ProgressHelper()
        {
            Task.Factory.StartNew(() =>
            {
                MonitorProcessPro();
            });
        }

        /// <summary>
        /// Builds an entry for an executable file rather than a running process, so MainWindowText
        /// stays unset. It returns null for an empty or missing path, and FileDesc stays null when
        /// version info cannot be read.
        /// </summary>
        public static ProcessFileInfo GetProcessInfoFromFilePath(string filePath)
        {
            if (!string.IsNullOrEmpty(filePath) && File.Exists(filePath))
            {
                var fileInfo = new ProcessFileInfo
                {
                    Path = filePath,
                    ProcessName = Path.GetFileNameWithoutExtension(filePath)
                };
                try
                {
                    fileInfo.FileDesc = FileVersionInfo.GetVersionInfo(filePath).FileDescription;
                }
                catch
                {
                }
                return fileInfo;
            }
            return null;
        }

        #endregion

        #region private members

        private static void MonitorProcessPro()
        {
            RefreshProcessList();
            // The first refresh above raises no event; only refreshes inside the loop notify.
            while (Running)
            {
                System.Threading.Thread.Sleep(2000);
                // Checked again after the sleep, so a stop requested during the 2-second wait
                // skips the final refresh and event.
                if (Running)
                {
                    RefreshProcessList();
                    ProcessListUpdated?.Invoke(null, EventArgs.Empty);
                }
            }
        }

        private static void RefreshProcessList()
        {
            var processes = new Dictionary<string, ProcessFileInfo>();
            Process[] pList = Process.GetProcesses();
            foreach (var p in pList)
            {
                string proFilePath = GetProcessFilePath(p);
                // Processes whose path could not be read are skipped. When several processes share
                // one executable, only the first one met supplies the name and window title.
                if (!string.IsNullOrEmpty(proFilePath) && !processes.ContainsKey(proFilePath))
                {
                    TryGetProcessInfo(p, out string name, out string title);
                    processes.Add(proFilePath, 
                        new ProcessFileInfo
                        {
                            Path = proFilePath,
                            ProcessName = name,
                            MainWindowText = title,
                            FileDesc = GetProcessFileDescription(proFilePath)
                        });
                }
            }
            // Sorted by path before the swap.
            progressList = processes.OrderBy(p => p.Key).ToDictionary(o => o.Key, o => o.Value);
        }

        private static void TryGetProcessInfo(Process process, out string name, out string mainWindowTitle)
        {
            // Both outputs start empty, so a null process or a throwing property read yields empty
            // strings rather than an exception.
            name = mainWindowTitle = "";
            if (process != null)
            {
                try
                {
                    name = process.ProcessName;
                    mainWindowTitle = process.MainWindowTitle;
                }
                catch { }
            }
        }

        /// <summary>
        /// Any failure reading the path gives an empty string, which RefreshProcessList treats as
        /// "skip this process".
        /// </summary>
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
                }
            }
            return "";
        }

        /// <summary>
        /// An empty path or an unreadable file gives an empty description.
        /// </summary>
        private static string GetProcessFileDescription(string filePath)
        {
            if (!string.IsNullOrEmpty(filePath))
            {
                try
                {
                    return FileVersionInfo.GetVersionInfo(filePath).FileDescription;
                }
                catch
                {
                }
            }
            return "";
        }

        #endregion
    }
}
