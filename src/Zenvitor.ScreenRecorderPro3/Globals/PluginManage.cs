using System;
using System.Timers;
using System.Windows.Forms;
using log4net;
using Zenvitor.CommUtilities;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    /// <summary>
    /// Follows the download and install of the video editor plugin and tells the download window
    /// its progress; plugin must be set before OnShown.
    /// </summary>
    public class PluginManage
    {
        private ILog log = LogManager.GetLogger(typeof(PluginManage));
        private System.Timers.Timer installTimer;
        private bool errored;

        public VideoEditorPlugin plugin = null;

        /// <summary>The plugin is installed.</summary>
        public bool Compeleted { get; set; }
        /// <summary>The text the download window shows.</summary>
        public string FileName { get; set; }
        public int Progress { get; set; }
        public int Total { get; set; }

        public event Action<int> ProgressChange = a => { };
        public event Action<int> ProgressInstallChange = a => { };
        public event Action CloseWindow = () => { };
        /// <summary>Raised when the plugin is installed, to start it.</summary>
        public event Action LoadExe = () => { };

        public void OnShown()
        {
            BindPluginEvents(true);
            plugin.Download();
        }

        /// <summary>Cancels a download or install still running.</summary>
        public bool OnClosing()
        {
            BindPluginEvents(false);
            if (!Compeleted && !errored)
                plugin?.Cancel();
            installTimer?.Stop();
            return true;
        }

        private void BindPluginEvents(bool bind)
        {
            var inner = plugin?.InnerPlugin;
            if (inner == null)
                return;
            if (bind)
            {
                inner.OnDownloadProgressChanged += OnDownloadProgressChanged;
                inner.OnInstalling += OnInstalling;
                inner.OnInstallCompleted += OnInstallCompleted;
                inner.OnError += OnError;
            }
            else
            {
                inner.OnDownloadProgressChanged -= OnDownloadProgressChanged;
                inner.OnInstalling -= OnInstalling;
                inner.OnInstallCompleted -= OnInstallCompleted;
                inner.OnError -= OnError;
            }
        }

        private void OnDownloadProgressChanged(object s, EasyHttp.ProgressChangedEventArgs e)
        {
            FileName = string.Format("{0} {1}%", Localization.Localization.Get("Requesting"), e.ProgressPercentage);
            Progress = e.ProgressPercentage;
            ProgressChange(Progress);
        }

        private void OnInstalling(object s, EventArgs e)
        {
            FileName = Localization.Localization.Get("Install");
            // The installer tells no progress: the window shows 80 until it has finished.
            installTimer = new System.Timers.Timer(1000);
            installTimer.Elapsed += (sender, args) => ProgressInstallChange(80);
            installTimer.Start();
        }

        private void OnInstallCompleted(object s, bool e)
        {
            log.Info("Installing completed: " + plugin.PluginName);
            FileName = Localization.Localization.Get("InstallSuccess");
            Compeleted = true;
            OnClosing();
            ProgressChange(100);
            CloseWindow();
            LoadExe();
        }

        private void OnError(object s, Exception e)
        {
            log.Error(string.Format("Plugin error, {0}, {1}.", plugin.PluginName, e));
            FileName = Localization.Localization.Get("InstallFailed");
            MessageBox.Show(e.Message, FileName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            errored = true;
            OnClosing();
            CloseWindow();
        }
    }
}
