/*
 * Drives the compression screen for one imported video. A quality choice is turned into an output
 * format, size and bitrate, and each change is previewed through a throttled call to EditeOperate.
 * Presets 0, 1 and 2 scale the source video bitrate through CompressPersentDic, while choice 3
 * opens a settings dialog whose results replace the format, bitrate and resolution. ImportFile
 * must run first, since SetQualityPara reads SourceItem and its OriginalTask. Exports pass
 * OutSize, OutFormat and OutBitrate to ExportConvert.
 */
using Zenvitor.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight.Command;
using Microsoft.WindowsAPICodePack.Dialogs;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class VideoCompressViewModel : VideoOperateViewModel
    {
        private bool isChoosingExportFile = false;
        /// <summary>
        /// Selected preset index: 0 to 2 are presets and 3 is a custom setting from the dialog; it
        /// starts at 1.
        /// </summary>
        private int quality = 1;
        /// <summary>
        /// Created with a 600 ms interval and used for every preview request.
        /// </summary>
        private Zenvitor.Media.Editing.Extension.Throttler throttler;
        private VideoItem sourceItem;

        /// <summary>
        /// Maps a preset index to the fraction of the source video bitrate that is kept: 0 keeps 70
        /// %, 1 keeps 50 % and 2 keeps 30 %.
        /// </summary>
        public Dictionary<int, double> CompressPersentDic;
        public VideoItem SourceItem
        {
            get { return sourceItem; }
            set { Set("SourceItem", ref sourceItem, value); }
        }

        public bool IsChoosingExportFile
        {
            get
            {
                return isChoosingExportFile;
            }
            set
            {
                Set("IsChoosingExportFile", ref isChoosingExportFile, value);
            }
        }

        public int Quality
        {
            get
            {
                return quality;
            }
            set
            {
                Set("Quality", ref quality, value);
            }
        }

        public double Progress
        {
            get
            {
                if (PlayerVM?.PlayerServer != null && HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }

                return 0;
            }
        }

        private long outBitrate;
        /// <summary>
        /// Values below 100000 are raised to 100000 whenever the source frame rate exceeds 1; for
        /// example, 30 % of a 300000 bitrate is 90000, which becomes 100000. Assignment needs
        /// SourceItem and its OriginalTask to be set.
        /// </summary>
        public long OutBitrate
        {
            get { return outBitrate; }
            set {
                if (value < 100000 && SourceItem.OriginalTask.in_framerate >1)
                {
                    Set("OutBitrate", ref outBitrate, 100000);
                }
                else
                {
                    Set("OutBitrate", ref outBitrate, value);
                }
                RaisePropertyChanged("outBitrate");
            }
        }

        public string OutFormat { get; set; }

        public int OutWidth { get; set; }

        public int OutHight { get; set; }

        /// <summary>
        /// Falls back to the source dimensions while OutWidth is 0, and to 0x0 when there is no
        /// source.
        /// </summary>
        public Size OutSize
        {
            get
            {
                Size outSize = new Size(OutWidth, OutHight);
                if (outSize.Width == 0)
                {
                    if (SourceItem == null)
                    {
                        return outSize;
                    }
                    outSize = new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
                }
                return outSize;
            }
        }

        #region Commands
        public ICommand QualitySelectCommand { get; private set; }
        #endregion

        public VideoCompressViewModel()
        {
            throttler = new Zenvitor.Media.Editing.Extension.Throttler(TimeSpan.FromMilliseconds(600));
            QualitySelectCommand = new RelayCommand<int>((o) => QualitySelectCommandImpl(o));
            CompressPersentDic = new Dictionary<int, double>() {
                {0, 0.7 },
                {1, 0.5 },
                {2, 0.3 },
            };
        }

        /// <summary>
        /// Presets derive their settings straight from the source; quality 1 on a 4000000 bitrate
        /// gives 2000000. The format is the mapped one when the source extension is a known
        /// compress extension, and mp4 otherwise.
        /// </summary>
        public void SetQualityPara(int quality)
        {
            if (quality != 3)
            {
                Quality = quality;
                string format = Path.GetExtension(SourceItem.DescriptionBase.FullPath).Replace(".", "").Trim();
                if (ConvertFormatOperate.CompressExtensions.Contains(format))
                {
                    OutFormat = ConvertFormatOperate.CompressFormatResolutionSettings.Where(o => o.Extension == format).FirstOrDefault().Format;
                }
                else
                {
                    OutFormat = "mp4";
                }
                OutWidth = (int)SourceItem.DescriptionBase.Width;
                OutHight = (int)SourceItem.DescriptionBase.Height;
                OutBitrate = (long)(SourceItem.OriginalTask.in_vbitrate * CompressPersentDic[quality]);
            }
            else
            {
                // Custom choice: the source's bitrates, frame rate, size and duration divided by
                // 1000 are handed to the dialog together with the current output settings.
                var vbitRate = SourceItem.OriginalTask.in_vbitrate;
                var abitRate = SourceItem.OriginalTask.in_abitrate;
                var framerate = SourceItem.OriginalTask.in_framerate;
                var width = (int)SourceItem.DescriptionBase.Width;
                var height = (int)SourceItem.DescriptionBase.Height;
                var length = SourceItem.OriginalTask.duration / 1000;
                var viewModel = new CompressParaSettingViewModel();
                viewModel.InitInfo(framerate, vbitRate, abitRate, OutBitrate, length, $"{width}x{height}",$"{OutWidth}x{OutHight}",OutFormat);
                bool? result = CompressParaSettingDialogHelper.Show(viewModel);
                // Only a confirmed dialog changes the settings, and Quality becomes 3 then; a
                // cancelled dialog leaves the previous values in place.
                if (result.Value)
                {
                    OutFormat = viewModel.Currentformat;
                    OutBitrate = (long)viewModel.CurrentBitrate;
                    // The resolution is read as "WIDTHxHEIGHT", for example "1280x720"; any other
                    // shape keeps the previous width and height.
                    string[] resoluta = viewModel.CurrentResolution.Split('x');
                    if (resoluta.Count() ==2)
                    {
                        OutWidth = Convert.ToInt32(resoluta[0]);
                        OutHight = Convert.ToInt32(resoluta[1]);
                    }
                    Quality = 3;
                }

            }
            SetPreview();
            // Quality is announced again even when unchanged, so bindings re-read it after a
            // cancelled dialog.
            RaisePropertyChanged("Quality");
        }

        private void QualitySelectCommandImpl(int value)
        {
            SetQualityPara(value); 
        }

        /// <summary>
        /// Uses the first item only when it is a VideoItem. OriginalTask is rebuilt from Task
        /// through a JSON round trip into a ConvertTask, and SetQualityPara later reads the input
        /// bitrate, frame rate and duration from it.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);

            if (!(videoItems.FirstOrDefault() is VideoItem firstItem))
            {
                return;
            }

            FilePath = firstItem.DescriptionBase.FullPath;

            SourceItem = firstItem;
            SourceItem.OriginalTask = SourceItem.Task.
                JsonToString().JsonFromString<ConvertTask>();

            // Preset 1 is applied before the first preview, and HasSource is set last.
            SetDefault();

            SetPreview(false, 0);
            HasSource = true;
        }

        /// <summary>
        /// The base check runs first. The output name uses OutFormat as its extension and the local
        /// time as yyyyMMdd-HHmmss, and an empty result from SetOutputFilePath cancels the export.
        /// </summary>
        protected override async Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;

            if (!await base.ExportCommandImpl())
            {
                return false;
            }

            IsUpload = false;

            string outPath = Path.Combine(OutputDir, $"{Path.GetFileNameWithoutExtension(FilePath)}-{Localization.Localization.Get("videoCompress")}-{System.DateTime.Now.ToString("yyyyMMdd-HHmmss")}.{OutFormat}");

            #region 输出文件
            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath))
                return false;
            #endregion

            ExportConvert(SourceItem, OutSize, outPath, Localization.Localization.Get("videoCompress"), OutBitrate);
            SetPreview();

            return true;
        }

        /// <summary>
        /// Same as the local export, except that it writes to OutputCloudDir, skips
        /// SetOutputFilePath and sets IsUpload.
        /// </summary>
        protected override async Task<bool> ExportCloudCommandImpl(object obj)
        {
            IsChoosingExportFile = false;

            if (!await base.ExportCloudCommandImpl(obj))
            {
                return false;
            }

            IsUpload = true;

            string outPath = Path.Combine(OutputCloudDir, $"{Path.GetFileNameWithoutExtension(FilePath)}-{Localization.Localization.Get("videoCompress")}-{System.DateTime.Now.ToString("yyyyMMdd-HHmmss")}.{OutFormat}");
            ExportConvert(SourceItem, OutSize, outPath, Localization.Localization.Get("videoCompress"), OutBitrate);
            SetPreview();

            return true;
        }

        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);
            SetDefault();
        }

        /// <summary>
        /// Resetting reapplies preset 1, which keeps 50 % of the source video bitrate.
        /// </summary>
        public void SetDefault()
        {
            SetQualityPara(1);
        }

        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing;
            SetPreview(playing ?? false, Progress);
        }

        /// <summary>
        /// The lambda reads the source item when the throttler runs it. With no source an empty
        /// preview is shown; otherwise the source is previewed at OutSize.
        /// </summary>
        public void SetPreview(bool playing, double progress)
        {
            throttler.Throttle(() =>
            {
                if (SourceItem == null)
                {
                    EditeOperate.Instance.PreviewEmpty();
                }
                else
                {
                    EditeOperate.Instance.Preview(new List<VideoItem>() { sourceItem }, OutSize, playing, progress);
                }
            });
        }
    }
}
