/*
 * Concrete plugin. Start runs the base InterStart, whose CreatePlugin builds an AppPlugin for an
 * executable under the working directory. DownPlugin then registers this instance with
 * DownPluginManage and starts the download on a thread-pool task. The AppPlugin language follows
 * AppSettings.Language, except that "Slovenian" becomes "English".
 */
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.CommUtilities.Native.Helpers;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.LightEditorPro.Globals
{
    /// <summary>
    /// 处理插件进度逻辑
    /// </summary>
    public class OnlineDownLoadPlugin : BasePlugin
    {
        public override string PluginName
        {
            get
            {
                return "Recorder";
            }
        }

        public override string PluginExecFile
        {
            get
            {
                // Stays empty until CreatePlugin runs on the first Start, so the inherited LoadExe
                // has nothing to launch before then.
                return pluginExecFile;
            }
        }

        private string pluginExecFile = "";
        public string extArgs = "";
        public string execDir = "";
        public bool isRecordClass = false;
        public void Start(string extArgs = "", bool isRecordClass = false)
        {
            InterStart(extArgs, isRecordClass);
        }

        protected override AppPlugin CreatePlugin(string execDir)
        {
            pluginExecFile = Path.Combine(execDir, "Video Editor Pro\\Video Editor Pro.exe");
            string name = "apowerrec";

            if (AppSettings.Language != @"Slovenian")
            {
                return new AppPlugin(Zenvitor.CommUtilities.Native.Common.enumProductID.VEPNETLightEditorvPro,
                name, pluginExecFile, AppSettings.Language, "1.7.1.17", "");
            }
            else
            {
                return new AppPlugin(Zenvitor.CommUtilities.Native.Common.enumProductID.VEPNETLightEditorvPro,
                  name, pluginExecFile, "English", "1.7.1.17", "");
            }
        }

        protected override void DownPlugin(string extArgs, string execDir,bool isRecordClass=false)
        {
            CancellationTokenSource tokenSource = new CancellationTokenSource();
            // Runs OnShown off the dispatcher thread; OnShown binds the progress events and then
            // calls Download.
            Task.Run(() =>
            {
                if (!tokenSource.IsCancellationRequested)
                {
                    DownPluginManage.plugin = this;
                    DownPluginManage.OnShown();
                }
            }, tokenSource.Token);
            // These fields are assigned after the task is queued, so code on that task cannot
            // count on them holding the new values yet.
            this.extArgs = extArgs;
            this.execDir = execDir;
            this.isRecordClass = isRecordClass;
        }

        public void LoadExe()
        {
            
        }
    }
}
