/*
 * Base for launchable plugins. InterStart moves the process working directory to the parent of the
 * executable's folder, creates the AppPlugin once through CreatePlugin, and then runs DownPlugin
 * synchronously on the WPF dispatcher. Download and Cancel forward to that AppPlugin and do
 * nothing until it exists. DownPluginManage is the progress relay that a subclass registers itself
 * with. LoadExe starts the plugin executable, and ChangePruoductNameShow rewrites the shell's
 * cached display name for it in the registry.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Forms;
using Zenvitor.CommUtilities.Native.Helpers;
using log4net;
using System.Diagnostics;

namespace Zenvitor.LightEditorPro.Globals
{
    public abstract class BasePlugin
    {

        private ILog log = LogManager.GetLogger(typeof(BasePlugin));
        private AppPlugin plugin = null;
        /// <summary>
        /// Total is 100 here, so the download-completed handler sets Progress to 100.
        /// </summary>
        public PluginManage DownPluginManage = new PluginManage() { Total = 100 };

         public AppPlugin InnerPlugin
        {
            get { return plugin; }
        }

        public virtual String PluginName
        {
            get { return "Abstract plugin"; }
        }


        public virtual String PluginExecFile
        {
            get { return ""; }
        }

        protected virtual void InterStart(string extArgs,bool isRecordClass = false)
        {
            string execDir = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            // Example: for an executable in X\bin, execDir is first X\bin, the whole process's
            // current directory becomes X, and execDir is re-read as X.
            Directory.SetCurrentDirectory(Directory.GetParent(execDir).FullName);
            execDir = Directory.GetCurrentDirectory();
            // The AppPlugin is created only once and later calls reuse it; a null result returns
            // without calling DownPlugin.
            if (plugin == null)
            {
                plugin = CreatePlugin(execDir);
            }

            if (plugin == null) return;
            System.Windows.Application.Current.Dispatcher.Invoke(() => DownPlugin(extArgs, execDir, isRecordClass));
        }

        public void Download() 
        {
            if (plugin != null)
            {
                plugin.Update();
            }
        }

        public void Cancel()
        {
            if (plugin != null)
            {
                plugin.Cancel();
            }
        }

        public void ChangePruoductNameShow(string data)
        {
            // Takes the trimmed text between "PluginExecFile:" and ", PluginVersion:"; for
            // example, "PluginExecFile: a.exe, PluginVersion: 1" yields "a.exe".
            String PluginExeName = data.Substring(data.IndexOf("PluginExecFile:") + ("PluginExecFile:").Length, data.IndexOf(", PluginVersion:") - data.IndexOf("PluginExecFile:") - ("PluginExecFile:").Length).Trim();
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Local Settings\\Software\\Microsoft\\Windows\\Shell\\MuiCache", true);

            if (regKey != null)
            {
                string regName = PluginExeName.ToString().Replace("\\\\", "\\") + ".FriendlyAppName";

                if (regKey.GetValue(regName) != null)
                {
                    string RegValue = regKey.GetValue(regName)?.ToString();
                    // Writes only when the entry already exists and is neither empty nor already
                    // "Recorder".
                    if (RegValue != "" && RegValue != "Recorder")
                    {
                        regKey.SetValue(regName, "Recorder");
                    }
                }
            }
            regKey?.Close();
        }
        public void LoadExe(string extArgs, string execDir,bool isRecordClass = false)
        {
            try
            {
                string args = "fromapowerrec";
                        // Subclasses must supply PluginExecFile. The base value is empty, so the
                        // start throws and the error is only logged.
                        Process.Start(new ProcessStartInfo(PluginExecFile,args)
                        {
                            UseShellExecute = false,
                            WorkingDirectory = execDir
                        });
            }
            catch (Exception e)
            {
                log.Error("Error in starting plugin, " + e.Message);
            }
        }

        protected abstract void DownPlugin(string extArgs, string execDir,bool isRecordClass = false);

        protected abstract AppPlugin CreatePlugin(string execDir);
    }
}
