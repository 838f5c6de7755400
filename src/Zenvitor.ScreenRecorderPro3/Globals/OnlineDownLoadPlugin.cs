/*
 * BasePlugin subclass that builds an AppPlugin for the editor executable under execDir and, once
 * started, shows the download manager on a background task. PluginExecFile stays empty until
 * CreatePlugin has run through Start.
 */
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Helpers;
using Common = Zenvitor.CommUtilities.Native.Common;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class OnlineDownLoadPlugin : BasePlugin
    {
        public override string PluginName
        {
            get { return "Recorder"; }
        }
        public override string PluginExecFile
        {
            get { return pluginExecFile; }
        }
        private string pluginExecFile= "";
        public string extArgs = "";
        public string execDir = "";
        public bool isRecordClass = false;
        public void Start(string extArgs = "", bool isRecordClass = false)
        {
            this.InterStart(extArgs, isRecordClass);
        }
        protected override CommUtilities.Native.Helpers.AppPlugin CreatePlugin(string execDir)
        {
            // The path is fixed relative to execDir, which InterStart has already moved up one
            // level from the application folder.
            pluginExecFile = Path.Combine(execDir, "Video Editor Pro\\Video Editor Pro.exe");
            string realAppType = "apowerrec";
            // The plugin uses the current language, except that Slovenian falls back to English.
            if (AppSettings.Language != "Slovenian")
                return new AppPlugin(Common.enumProductID.VIDEO_EDITOR_PRO, realAppType, pluginExecFile,
                    AppSettings.Language, "1.7.1.17"); ;
            return new AppPlugin(Common.enumProductID.VIDEO_EDITOR_PRO, realAppType, pluginExecFile,
                "English", "1.7.1.17");
        }

        protected override void DownPlugin(string extArgs, string execDir, bool isRecordClass = false)
        {
            CancellationTokenSource tokenSource = new CancellationTokenSource();
            // OnShown runs on a thread-pool thread, not on the UI thread that called DownPlugin.
            Task cancelableTask = Task.Run(() =>
            {
                if (!tokenSource.IsCancellationRequested)
                {
                    DownPluginManage.OnShown();
                }
            }, tokenSource.Token);
            // The arguments are stored in the public fields after the task has been queued.
            this.extArgs = extArgs;
            this.execDir = execDir;
            this.isRecordClass = isRecordClass;
        }

        public void LoadExe()
        {
        }
    }
}
