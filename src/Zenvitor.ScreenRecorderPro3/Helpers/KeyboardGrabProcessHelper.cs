/*
 * Starts an external key-display helper program that sits beside the application, and stops it
 * again. OpenKeyboardGrab first stops any running copy. It then builds command-line arguments from
 * the key-display settings, the selected recording region and the DPI scale, starts the program
 * with its output redirected, and keeps the Process in KeyboardGrabProcess.
 * CheckAndKillKeyboardGrab closes that process and any other process with the same name.
 */
using System;
using System.Diagnostics;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class KeyboardGrabProcessHelper
    {
        static log4net.ILog log = log4net.LogManager.GetLogger(typeof(KeyboardGrabProcessHelper));
        struct Area
        {
            public int X;
            public int Y;
            public int Width;
            public int Height;
            public double Scaled;
        }
        /// <summary>
        /// Resolved against the application's startup folder, not the working directory.
        /// </summary>
        public static string KeyboardGrabExe = "Plugins/KeyboardGrab.exe";

        public enum ControllerType
        {// 不显示，显示所有按键，只显示修饰键，只显示常规键
            None, AllKeys, OnlyModiferKeys, OnlyNormalKeys
        }

        public static Process KeyboardGrabProcess;

        /// <summary>
        /// With OpenShowKeys off the result is None whatever the other flags say. With it on, both
        /// flags give AllKeys, one flag gives its own mode, and neither gives None.
        /// </summary>
        public static ControllerType GetKeyControllerType()
        {
            if (AppSettings.OpenShowKeys)
            {
                if (AppSettings.ShowNormalKeys && AppSettings.ShowModiferKeys)
                {
                    return ControllerType.AllKeys;
                }
                if (AppSettings.ShowNormalKeys)
                {
                    return ControllerType.OnlyNormalKeys;
                }
                if (AppSettings.ShowModiferKeys)
                {
                    return ControllerType.OnlyModiferKeys;
                }
                else
                {
                    return ControllerType.None;
                }
            }
            else
            {
                return ControllerType.None;
            }
        }

        public static void OpenKeyboardGrab()
        {
            // Runs first so that previous copies, tracked or not, are gone before a new one
            // starts.
            CheckAndKillKeyboardGrab();
            UIRecOptions.Instance.SelectRegionChanged += new Action(Instance_SelectRegionChanged);
            try
            {
                if (System.IO.File.Exists(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath,KeyboardGrabExe)))
                {
                    string ctPrefix = "/ct ";
                    string controllerArg, showTimeArg, regionArg;

                    ControllerType t = GetKeyControllerType();
                    controllerArg = ctPrefix + t.ToString();
                    string mstPrefix = "/mst ";
                    // ShowTime is in seconds and the helper gets milliseconds: 3 becomes "/mst
                    // 3000".
                    int showTimeMs = AppSettings.ShowTime * 1000;
                    showTimeArg = mstPrefix + showTimeMs.ToString();

                    string regionFormat = "/ltwhd {0};{1};{2};{3};{4}";



                    object[] regionValues = {
                    UIRecOptions.Instance.SelectedRegion.X,
                     UIRecOptions.Instance.SelectedRegion.Y,
                 UIRecOptions.Instance.SelectedRegion.Width,
                     UIRecOptions.Instance.SelectedRegion.Height,
                    DpiHelper.DpiScaleFactorX
                };
                    // A region at (100, 50) sized 800x600 with a scale of 2 gives "/ltwhd
                    // 100;50;800;600;2".
                    regionArg = string.Format(regionFormat, regionValues);

                    ProcessStartInfo proc = new ProcessStartInfo();
                    proc.FileName = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath,KeyboardGrabExe);
                    proc.Arguments = controllerArg + " " + showTimeArg + " " + regionArg;
                    // BeginOutputReadLine needs redirected output, and redirection needs
                    // UseShellExecute off.
                    proc.RedirectStandardOutput = true;
                    proc.UseShellExecute = false;

                    KeyboardGrabProcess = Process.Start(proc);

                    // The handler is attached before reading starts, so it sees every line; each
                    // line is echoed to the console with a "kb:" prefix.
                    KeyboardGrabProcess.OutputDataReceived += new DataReceivedEventHandler(OutputHandler);
                    KeyboardGrabProcess.BeginOutputReadLine();
                    log.Info("Start KeyboardGrab!");
                }
                else
                {
                    log.Info("KeyboardGrab not find!");
                }

            }
            catch (Exception e)
            {
                log.Error("OpenKeyboardGrab error." + e.Message);
            }
        }

        static void Instance_SelectRegionChanged()
        {
        }

        private static void OutputHandler(object sendingProcess, DataReceivedEventArgs outLine)
        {
            Console.WriteLine("kb:" + outLine.Data);
        }

        /// <summary>
        /// 检查KeyboardGrab是否运行并关闭
        /// </summary>
        public static void CheckAndKillKeyboardGrab()
        {
            try
            {
                if (KeyboardGrabProcess != null)
                {
                    log.Info("Kill KeyboardGrabProcess.");
                    // CloseMainWindow asks the process to close through its main window and
                    // returns false when it has none, in which case the process is killed.
                    if (!KeyboardGrabProcess.CloseMainWindow())
                    {
                        KeyboardGrabProcess.Kill();
                    }
                }

                // Also stops copies started elsewhere, found by process name. Any exception from
                // either step is logged and ends the method, so a failure in the first step skips
                // this loop.
                foreach (Process process in Process.GetProcessesByName("KeyboardGrab"))
                {
                    log.Info("Kill KeyboardGrab by handle.");
                    if (!process.CloseMainWindow())
                    {
                        process.Kill();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Kill KeyboardGrab by handle error." + ex.Message);
            }

        }
    }
}
