/*
 * Works like BasePlugin but is built around AppCustomPlugin. Start moves to the folder above the
 * application folder, creates the plugin for the editor executable there with a fixed download
 * URL, and then shows the download manager. The manager gets a reference to this object before
 * OnShown runs. Download and Cancel forward to the plugin once it exists, and LoadExe launches
 * PluginExecFile.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class VideoEditorPlugin
    {
        private ILog log = LogManager.GetLogger(typeof(BasePlugin));
        private AppCustomPlugin plugin;
        public PluginManage DownPluginManage = new PluginManage() { Total=100};
        public AppCustomPlugin InnerPlugin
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

        public void Start(string extArgs = "", bool isRecordClass = false)
        {
            this.InterStart(extArgs, isRecordClass);
        }
        protected void InterStart(string extArgs, bool isRecordClass = false)
        {
            String execDir = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            // Changes the process-wide current directory to the parent of the application folder,
            // and execDir then holds that parent, e.g. C:\App for an executable in C:\App\bin.
            Directory.SetCurrentDirectory(Directory.GetParent(execDir).FullName);
            execDir = Directory.GetCurrentDirectory();
            // The plugin is created once; later Start calls reuse it along with the language it
            // was built with.
            if (this.plugin == null)
            {
                string pluginExecFile = Path.Combine(execDir, "Video Editor Pro\\Video Editor Pro.exe");
                // Slovenian falls back to English; every other language is passed through.
                if (AppSettings.Language != "Slovenian")
                {
                    this.plugin = new AppCustomPlugin(pluginExecFile, AppSettings.Language, "VideoEditorPro");
                }
                else
                    this.plugin = new AppCustomPlugin(pluginExecFile, "English", "VideoEditorPro");
                this.plugin.PluginDownloadUrl = "https://downloads.example/down.php?softid=videoeditorinstall";
            }
            if (this.plugin == null)
                return;
            // DownPlugin runs on the UI thread through a blocking Dispatcher.Invoke, and it then
            // queues the manager on a thread-pool task.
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
        public void LoadExe(string extArgs, string execDir, bool isRecordClass = false)
        {

            string args = "fromapowerrec";
            try
            {
                // Launches PluginExecFile directly with the fixed argument; a failure to start is
                // logged and swallowed.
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
        protected void DownPlugin(string extArgs, string execDir, bool isRecordClass = false)
        {
            CancellationTokenSource tokenSource = new CancellationTokenSource();
            Task cancelableTask = Task.Run(() =>
            {
                if (!tokenSource.IsCancellationRequested)
                {
                    // The manager gets this object before OnShown runs.
                    DownPluginManage.plugin = this;
                    DownPluginManage.OnShown();
                }
            }, tokenSource.Token);
        }
    }
}
