/*
 * Backs the compression dialog for a recorded file. It builds a VideoCompressor from the file's
 * recording parameters and exposes its size estimates for each quality. On Compress it checks the
 * trial, asks for a save path, closes itself and hands a VideoCompressingControlViewModel to the
 * edit window, showing that window first if none is open.
 */
using log4net;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.WPS;
using System.Windows.Media;
using System.Linq;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VideoCompressDialogViewModel : DialogViewModel
    {
        //log4net add
        ILog log = LogManager.GetLogger(typeof(VideoCompressDialogViewModel));

        static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("zipTitleIcon");

        /// <summary>
        /// Set by the view; it becomes the Mode of the compressing view model.
        /// </summary>
        public int SelectedQuality { get; set; }

        public string FilePath { get; private set; }


        public override ImageSource Logo
        {
            get { return logo; }
        }

        /// <summary>
        /// 选择压缩画质提示
        /// </summary>
        string compressQuality = Localization.Localization.Get("CompressQuality");
        public string CompressQuality
        {
            get { return compressQuality; }
            set { Set(ref compressQuality, value); }
        }

        /// <summary>
        /// 压缩
        /// </summary>
        public ICommand CompressCommand { get; private set; }


        VideoCompressor compressor;

        /// <summary>
        /// All three sizes are zero unless a compressor exists; otherwise CalcCompressSize fills
        /// them.
        /// </summary>
        public void GetQualitySizes(out long highSize, out long middleSize, out long lowSize)
        {
            highSize = middleSize = lowSize = 0;
            if (this.compressor != null)
            {
                this.compressor.CalcCompressSize(out highSize, out middleSize, out lowSize);
            }
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="recMode"></param>
        /// <param name="fps"></param>
        /// <param name="bitrate"></param>
        /// <param name="duration"></param>
        public VideoCompressDialogViewModel(string filePath, int recMode, int fps, int bitrate, long duration)
        {
            this.FilePath = filePath;
            this.compressor = new VideoCompressor(filePath, recMode, fps, bitrate, duration);
            // Finds the file's entry in the recording list by the compressor's source path. When
            // none is found, a new RecordAVFile is used, so the audio test reads its default
            // value. Audio files get the tone-quality prompt.
            var ravf = RecordAVFileList.FileList.Where(o => o.FullPath == this.compressor.SrcFile).FirstOrDefault();
            if(ravf == null)
                ravf = new RecordAVFile();
            if (ravf.IsAudio)
            {
                this.CompressQuality = Localization.Localization.Get("CompressToneQuality");
            }
            this.CompressCommand = new RelayCommand(CompressCommandImp);
        }

        /// <summary>
        /// Checks the trial, asks for a path, closes this dialog and starts compression in the edit
        /// window, in that order.
        /// </summary>
        void CompressCommandImp()
        {
            //1.压缩之前先判断有没有注册
            if (!RegisterMgr.IsRegistered && !App.IsWPS && !App.IsEvviria)
            {
                // Unregistered users of other builds see the trial warning, and compression
                // continues only if RegisterMgr.TrialRecContinue is then true. WPS and Evviria
                // builds skip this check.
                RegisterMgr.WarnTrial(false, this, null);
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }

            //2.提示保存的路径
            var saveFileName = FileNameHelper.GetExportFileName("Compress", this.compressor.SrcFile, true);

            // An empty name ends the command with this dialog still open.
            if (string.IsNullOrEmpty(saveFileName)) return;

            // This dialog is closed before the compressing view model is created and handed off.
            this.CloseCommand.Execute(null);
            var vm = new VideoCompressingControlViewModel(this.compressor);

            vm.DstFilePath = saveFileName;
            vm.Mode = this.SelectedQuality;

            // Only unregistered users who chose to continue get the trial flag on the compressing
            // view model.
            if (!RegisterMgr.IsRegistered && RegisterMgr.TrialRecContinue)
                vm.IsTrialRecContinue = RegisterMgr.TrialRecContinue;

            // From the main list no file list is open (never opened, or closed): it opens on the
            // file, as the list's edit does, and shows the compression once it is loaded.
            if (VideoEditWindowHelper.instance?.BoundedWindow == null)
            {
                ViewModelLocator.Instance.Main.CloseToTray();
                VideoEditWindowHelper.Show(null, FilePath, 0, compressor.SrcFileFps, true, RecordAVFileList.FileList.FirstOrDefault(o => o.FullPath == FilePath));
                var editWindow = VideoEditWindowHelper.instance;
                // The window created by Show is captured in a local, and the start is queued at
                // ContextIdle so it runs after the new window's pending dispatcher work. The
                // return stops the direct call below.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(new System.Action(() => editWindow.StartEditFileCompression(vm)), System.Windows.Threading.DispatcherPriority.ContextIdle);
                return;
            }
            // An open edit window starts the compression at once.
            VideoEditWindowHelper.instance.StartEditFileCompression(vm);

        }
    }
}
