/*
 * Base class for plugins that wrap an AppPlugin. A subclass supplies CreatePlugin to build the
 * plugin and DownPlugin to act on it, and InterStart calls them in that order. Download and Cancel
 * forward to the wrapped plugin and do nothing before it exists. ChangePruoductNameShow renames
 * the plugin's entry in the Windows shell MuiCache, and LoadExe launches PluginExecFile.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using log4net;
using Microsoft.Win32;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public abstract class BasePlugin
    {
        private ILog log = LogManager.GetLogger(typeof(BasePlugin));
        private CommUtilities.Native.Helpers.AppPlugin plugin;
        public PluginManage DownPluginManage = new PluginManage() { Total = 100 };

        public CommUtilities.Native.Helpers.AppPlugin InnerPlugin
        {
            get
            {
                return this.plugin;
            }
        }

        public virtual string PluginName
        {
            get { return "Abstract plugin"; }
        }

        public virtual string PluginExecFile
        {
            get { return ""; }
        }



        protected abstract void DownPlugin(string extArgs, string execDir, bool isRecordClass = false);
        protected abstract CommUtilities.Native.Helpers.AppPlugin CreatePlugin(string execDir);

        protected virtual void InterStart(string extArgs,bool isRecordClass = false)
        {
            String execDir = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);            
            // Moves the process-wide current directory one level up from the executable's folder
            // and uses that as execDir: for an executable in C:\App\bin, execDir becomes C:\App.
            Directory.SetCurrentDirectory(Directory.GetParent(execDir).FullName);
            execDir = Directory.GetCurrentDirectory();
            // The plugin is created once and reused on later calls. If CreatePlugin returns null,
            // the call ends without running DownPlugin.
            if (this.plugin == null)
            {
                this.plugin = this.CreatePlugin(execDir);
            }
            if (this.plugin == null)
                return;
            // Dispatcher.Invoke runs DownPlugin on the UI thread and blocks the caller until it
            // returns.
            System.Windows.Application.Current.Dispatcher.Invoke(() => { this.DownPlugin(extArgs, execDir, isRecordClass); });
        }

        public void Download()
        {
            if (this.plugin != null)
            {
                this.plugin.Update();
            }
        }

        public void Cancel()
        {
            if (this.plugin != null)
            {
                this.plugin.Cancel();
            }
        }

        public void ChangePruoductNameShow(string data)
        {
            // Takes the trimmed text between "PluginExecFile:" and ", PluginVersion:", so both
            // markers must be present with the first one earlier; otherwise the start or length is
            // wrong and Substring can throw. For "PluginExecFile: C:\\a\\b.exe, PluginVersion: 2"
            // it yields "C:\\a\\b.exe".
            string exeName = data.Substring(data.IndexOf("PluginExecFile:") + ("PluginExecFile:").Length, data.IndexOf(", PluginVersion:") - data.IndexOf("PluginExecFile:") - ("PluginExecFile:").Length).Trim();
            RegistryKey MuiCache = Registry.ClassesRoot.OpenSubKey("Local Settings\\Software\\Microsoft\\Windows\\Shell\\MuiCache", true);
            if (MuiCache != null)
            {
                // Doubled backslashes are collapsed, so that example gives the value name
                // C:\a\b.exe.FriendlyAppName.
                string searchKey = exeName.ToString().Replace(@"\\", @"\") + ".FriendlyAppName";
                if (MuiCache.GetValue(searchKey) != null)
                {
                    string showName = MuiCache.GetValue(searchKey)?.ToString();
                    // Only an existing, non-empty display name other than "Recorder" is
                    // overwritten; a missing entry is not created.
                    if(!string.IsNullOrEmpty(showName) && showName != "Recorder")
                    { 
                        MuiCache.SetValue(searchKey, "Recorder");
                    }
                }
            }
            MuiCache?.Close();
        }
        public void LoadExe(string extArgs, string execDir, bool isRecordClass = false)
        {

            string args = "fromapowerrec";            
            try
            {
                            // Starts the executable directly, with the fixed argument and execDir
                            // as the working folder; a start failure is logged rather than thrown.
                            ProcessStartInfo psi = new ProcessStartInfo(this.PluginExecFile, args)
                            {
                                UseShellExecute = false,
                                WorkingDirectory = execDir,
                            };
                            Process.Start(psi);
            }
            catch (Exception ex)
            {
                log.Error($"Error in starting plugin, {ex.Message}");
            }
        }

    }
}
