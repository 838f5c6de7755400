/*
 * Relays an AppPlugin's download and install lifecycle to a progress dialog. OnShown binds
 * handlers to the inner AppPlugin's events and starts the download. The handlers then update
 * FileName and Progress and raise ProgressChange, ProgressInstallChange, CloseWindow and LoadExe
 * as the lifecycle advances. A successful install and an error both call OnClosing, which unbinds
 * the handlers, cancels only when neither finished nor failed, and stops the install timer. The
 * dialog can also call OnClosing to abort a running download.
 */
using System;
using static Zenvitor.CommUtilities.EasyHttp;
using Zenvitor.LightEditorPro.Localization;
using System.Windows.Forms;
using Zenvitor.CommUtilities.Native.Helpers;
using log4net;
using System.Timers;
using System.Windows;
namespace Zenvitor.LightEditorPro.Globals
{
    public class PluginManage
    {
        private System.Timers.Timer convertTimer;
        /// <summary>
        /// 是否插件安装好
        /// </summary>
        public bool Compeleted { get; set; }
        /// <summary>
        /// 弹框显示名称
        /// </summary>
        public string FileName { get; set; }
        /// <summary>
        /// 进度
        /// </summary>
        public int Progress { get; set; }
        /// <summary>
        /// 最大进度
        /// </summary>
        public int Total { get; set; }

        public BasePlugin plugin = null;
        /// <summary>
        /// 下载进度相关
        /// </summary>
        public event Action<int> ProgressChange = new Action<int>(a => { });
        /// <summary>
        /// 安装进度相关
        /// </summary>
        public event Action<int> ProgressInstallChange = new Action<int>(a=> { });
        /// <summary>
        /// 关闭弹框相关
        /// </summary>
        public event Action CloseWindow = new Action(() => { });
        /// <summary>
        /// 安装成功调用exe操作
        /// </summary>
        public event Action LoadExe = new Action(() => { });

        private ILog log = LogManager.GetLogger(typeof(PluginManage));
        private string dstDir = "";
        /// <summary>
        /// 下载安装发生错误
        /// </summary>
        private bool errored = false;

        public PluginManage() { }
        /// <summary>
        /// plugin must be set before this call; Download does nothing if the inner AppPlugin was
        /// never created.
        /// </summary>
        public void OnShown()
        {
            BindPluginEvents();
            plugin.Download();
        }

        public bool OnClosing()
        {

            UnBindPluginEvents();
            // After success or an error there is nothing left to cancel, so only an interrupted
            // run is cancelled.
            if (!Compeleted && !errored)
            {
                plugin.Cancel();
            }
            DoClose();
            return true;
        }
        public PluginManage(BasePlugin plugin, string dstDir)
        {
            this.plugin = plugin;
            this.dstDir = dstDir;
        }

        private void BindPluginEvents()
        {
            if (plugin != null && plugin.InnerPlugin != null)
            {
                plugin.InnerPlugin.OnRequesting += plugin_onRequesting;
                plugin.InnerPlugin.OnDownloadProgressChanged += plugin_onDownloadProgressChanged;
                plugin.InnerPlugin.OnDownloadCompleted += plugin_onDownloadCompleted;
                plugin.InnerPlugin.OnInstalling += plugin_onInstalling;
                plugin.InnerPlugin.OnInstallCompleted += plugin_onInstallCompleted;
                plugin.InnerPlugin.OnError += plugin_onError;
            }
        }
        /// <summary>
        /// Like binding, InnerPlugin is null-checked here, so nothing is unbound if the plugin was
        /// never created.
        /// </summary>
        private void UnBindPluginEvents()
        {
            if (plugin != null && plugin.InnerPlugin != null)
            {
                plugin.InnerPlugin.OnRequesting -= plugin_onRequesting;
                plugin.InnerPlugin.OnDownloadProgressChanged -= plugin_onDownloadProgressChanged;
                plugin.InnerPlugin.OnDownloadCompleted -= plugin_onDownloadCompleted;
                plugin.InnerPlugin.OnInstalling -= plugin_onInstalling;
                plugin.InnerPlugin.OnInstallCompleted -= plugin_onInstallCompleted;
                plugin.InnerPlugin.OnError -= plugin_onError;
            }
        }

        private void plugin_onRequesting(object s, EventArgs e)
        {

            if (plugin != null)
            {
                log.Info("Plugin requesting: " + plugin.PluginName);
            }
            FileName = Localization.Localization.Get("Requesting");
        }

        private void plugin_onDownloadProgressChanged(object s, ProgressChangedEventArgs e)
        {
            // Example: 42 percent gives the "Requesting" text followed by " 42%", and Progress
            // becomes 42.
            FileName = string.Format("{0} {1}%", Localization.Localization.Get("Requesting"), e.ProgressPercentage);
            Progress = e.ProgressPercentage;
            ProgressChange(Progress);

        }

        private void plugin_onDownloadCompleted(object s, CompletedEventArgs e)
        {
            if (plugin != null)
            {
                log.Info("Downloading completed: " + plugin.PluginName);
            }
            FileName = Localization.Localization.Get("Requesting");
            // Only the property is set here and no ProgressChange is raised. With the Total of 100
            // set by BasePlugin, Progress becomes 100.
            Progress = Total;
        }

        private void plugin_onInstalling(object s, EventArgs e)
        {
            FileName = Localization.Localization.Get("Install");
            // Elapsed fires every second on a thread-pool thread and reports a fixed 80 each time
            // until DoClose stops the timer. Subscribers that touch UI must marshal to the UI
            // thread.
            convertTimer = new System.Timers.Timer();
            convertTimer.Interval = 1000;
            convertTimer.Elapsed += new ElapsedEventHandler(OnConvertTimerElapsed);
            convertTimer.Start();
        }

        private void OnConvertTimerElapsed(object sender, ElapsedEventArgs e)
        {
            this.ProgressInstallChange(80);
        }

        private void plugin_onInstallCompleted(object s, bool e)
        {
            if (plugin != null)
            {
                log.Info("Installing completed: " + plugin.PluginName);
            }
            FileName = Localization.Localization.Get("InstallSuccess");
            // Set before OnClosing so that call skips Cancel. The final 100 is reported after the
            // handlers are unbound; then the dialog closes and LoadExe subscribers run.
            Compeleted = true;
            OnClosing();
            ProgressChange(100);
            CloseWindow();
            LoadExe();
        }

        private void plugin_onError(object s, Exception e)
        {

            string msg = e.Message;
            if (plugin != null)
            {
                log.Error(String.Format("Plugin error, {0}, {1}.", plugin.PluginName, e.ToString()));
            }
            FileName = Localization.Localization.Get("InstallFailed");
            // The message box is modal, so the rest of this handler waits until the user dismisses
            // it.
            System.Windows.Forms.MessageBox.Show(msg, FileName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            // Set before OnClosing so a failed run is not cancelled.
            errored = true;
            OnClosing();
            CloseWindow();
        }
        public void DoClose()
        {
            // Only the install timer needs stopping; it is null when installation never started.
            if (convertTimer!=null)
                convertTimer.Stop();
        }
    }
}
