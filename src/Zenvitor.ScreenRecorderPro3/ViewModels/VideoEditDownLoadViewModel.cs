/*
 * Runs a download dialog for the video editor plugin. The constructor subscribes to the plugin
 * manager's download, install and close events, then starts it. Download progress is scaled to the
 * first 80 points of the bar, and install progress steps the bar upward on a timer. The close
 * event raises Close on the UI dispatcher. The isInstall flag limits install animation to one run
 * until the window closes.
 */
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Views;
using log4net;
using Newtonsoft.Json;
using System;
using System.Windows;
namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoEditDownLoadViewModel : DialogViewModel
    {
        /// <summary>
        /// 日志工具
        /// </summary>
        private readonly ILog log = LogManager.GetLogger(typeof(VideoEditDownLoadViewModel));
        /// <summary>
        /// 视频编辑器本地插件管理
        /// </summary>
        private VideoEditorPlugin manage = new VideoEditorPlugin();
        /// <summary>
        /// Starts with an empty handler so this.Close() can be raised without a null check.
        /// </summary>
        public event Action Close = () => { };
        #region binding property
        public string ProductNameStr
        {
            get { return ViewModelLocator.Instance.Main.AppName; }
        }
        private bool isInstall;
        private double progress;
        /// <summary>
        /// 请求中。。。
        /// </summary>
        private string requesting = Localization.Localization.Get("Requesting") + "...";
        public double Progress
        {
            get => this.progress;
            set => this.Set<double>(nameof(this.Progress), ref this.progress, value);
        }
        public string Requesting
        {
            get => this.requesting;
            set => this.Set<string>(nameof(this.Requesting), ref this.requesting, value);
        }
        public IntPtr HostWindowHandle { get; set; } = IntPtr.Zero;
        #endregion
        public VideoEditDownLoadViewModel()
        {
            // These handlers are attached before manage.Start, so events raised once Start runs
            // reach them.
            manage.DownPluginManage.ProgressChange += ProgressChange;//监听进度，设置下载条进度值
            manage.DownPluginManage.ProgressInstallChange += ProgressInstallChange;//监听进度，设置下载条进度值
            manage.DownPluginManage.CloseWindow += CloseWindow;//关闭本窗口
            manage.DownPluginManage.LoadExe += LoadExe;
            manage.Start("", false);
            isInstall = false;
        }
        private void ProgressChange(int progress)
        {
            OnConvertTick(progress);
        }
        /// <summary>
        /// 安装插件进度条递增
        /// </summary>
        /// <param name="progress"></param>
        private void ProgressInstallChange(int progress)
        {
            int count = 0;
            // Only the first install event animates the bar; later ones return here until
            // CloseWindow clears the flag.
            if (isInstall)
            {
                return;
            }
            // Advances the bar by one every 500 ms for at most 20 steps, starting from the
            // reported value. For example, 80 climbs to 99 over about ten seconds. The loop stops
            // early if Progress equals exactly 100. The sleep blocks the calling thread, while
            // each assignment goes through the dispatcher.
            while (count < 20 && Progress != 100)
            {
                isInstall = true;
                Application.Current.Dispatcher.Invoke(() => Progress = (progress + count));
                count++;
                System.Threading.Thread.Sleep(500);
            }
        }
        private void OnConvertTick(int arg)
        {
            // Maps the download percentage onto the bar's first 80 points, so 50 becomes 40.
            Progress = (arg * 0.8);
        }
        /// <summary>
        /// 关闭窗口
        /// </summary>
        private void CloseWindow()
        {
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                // Clearing the flag lets a later install event animate again.
                isInstall = false;
                this.Close();
            }));
        }

        private void LoadExe()
        {
        }
    }
}
