/*
 * Backs the compression settings dialog, and InitInfo must run before it is shown. InitInfo loads
 * the compression format list, puts the source resolution at the top of each format's resolution
 * list, selects the requested output format and resolution, and estimates the output size with a
 * minimum and maximum in one size unit. While the dialog is open, CurrentBitrate turns the edited
 * size back into a video bitrate. OnOK writes the chosen format and resolution into Currentformat
 * and CurrentResolution as plain strings.
 */
using Zenvitor.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Zenvitor.Media.Editing;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class CompressParaSettingViewModel : DialogViewModel
    {
        #region field
        /// <summary>
        /// 视频时长
        /// </summary>
        public long CurrentDuration { get; set; }
        /// <summary>
        /// 视频格式
        /// </summary>
        private string currentformat = "";
        public string Currentformat
        {
            get
            {
                return currentformat;
            }
            set
            {
                Set(() => Currentformat, ref currentformat, value);
            }
        }
        /// <summary>
        /// 分辨率
        /// </summary>
        private string currentResolution = "";
        public string CurrentResolution
        {
            get
            {
                return currentResolution;
            }
            set
            {
                Set(() => CurrentResolution, ref currentResolution, value);
            }
        }
        /// <summary>
        /// 默认可选格式和分辨率
        /// </summary>
        private FormatResolutionSetting currentFormatSetting;
        public FormatResolutionSetting CurrentFormatSetting
        {
            get
            {
                return currentFormatSetting;
            }
            set
            {
                Set(() => CurrentFormatSetting, ref currentFormatSetting, value);
            }
        }
        /// <summary>
        /// 全部可选格式和分辨率
        /// </summary>
        private ObservableCollection<FormatResolutionSetting> formatResolutionSettings;
        public ObservableCollection<FormatResolutionSetting> FormatResolutionSettings
        {
            get
            {
                return formatResolutionSettings;
            }
            set
            {
                Set(() => FormatResolutionSettings, ref formatResolutionSettings, value);
            }
        }
        /// <summary>
        /// 文件MIN Size
        /// </summary>
        private double minSize = 0;
        public double MinSize
        {
            get
            {
                return minSize;
            }
            set
            {
                Set(() => MinSize, ref minSize, value);
            }
        }

        /// <summary>
        /// 文件MAX Size
        /// </summary>
        private double maxSize = 0;
        public double MaxSize
        {
            get
            {
                return maxSize;
            }
            set
            {
                Set(() => MaxSize, ref maxSize, value);
            }
        }

        /// <summary>
        /// 文件当前Size
        /// </summary>
        private double currentSize = 0;
        public double CurrentSize
        {
            get
            {
                return currentSize;
            }
            set
            {
                Set(() => CurrentSize, ref currentSize, value);
            }
        }

        /// <summary>
        /// 文件当前比特率
        /// </summary>
        public double CurrentBitrate
        {
            get
            {
                // Reverses the size estimate in InitInfo: bytes times 8 times 1000, divided by
                // duration, minus the audio bitrate, in long arithmetic so the division truncates.
                // For example, 8,460,000 bytes over a duration of 60000 gives 1,128,000, and
                // subtracting 128,000 audio leaves 1,000,000. A zero duration returns the fixed
                // 122 instead of dividing.
                long fileSize = FormatSizeOperate.ToFileBSizeWithUnit(CurrentSize, CurrentUnit);
                if (CurrentDuration == 0)
                {
                    return 122;
                }
                return fileSize * 8 * 1000 / CurrentDuration - CurrentAudioBitrate;
            }
        }

        /// <summary>
        /// 文件Size描述
        /// </summary>
        private string sizeDescription = "";
        public string SizeDescription
        {
            get
            {
                return sizeDescription;
            }
            set
            {
                Set(() => SizeDescription, ref sizeDescription, value);
            }
        }

        /// <summary>
        /// 文件SizeUnit
        /// </summary>
        private MathExt.FormatFileSizeUnit currentUnit;
        public MathExt.FormatFileSizeUnit CurrentUnit
        {
            get
            {
                return currentUnit;
            }
            set
            {
                Set(() => CurrentUnit, ref currentUnit, value);
            }
        }

        /// <summary>
        /// 当前压缩视频的音频码率
        /// </summary>
        public long CurrentAudioBitrate { get; set; }
        #endregion
        #region construct
        public CompressParaSettingViewModel()
        {

        }

        public override void RaisePropertyChanged<T>(string propertyName = null, T oldValue = default(T), T newValue = default(T), bool broadcast = false)
        {
            base.RaisePropertyChanged(propertyName, oldValue, newValue, broadcast);
            switch (propertyName)
            {
                case nameof(Currentformat):
                    break;
                case nameof(CurrentSize):
                    break;
                default:
                    break;
            }
        }
        #endregion
        #region function method
        /// <summary>
        /// 初始化参数
        /// </summary>
        public void InitInfo(double fileFps, double fileBitrate, long fileAudioBitrate, double outFileBitrate, long fileDuration, string fileResolution, string outFileResolution, string outFileFormat)
        {
            FormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            FormatResolutionSettings = ConvertFormatOperate.CompressFormatResolutionSettings;

            // Both resolutions must have the form WidthxHeight, e.g. "1920x1080"; a string without
            // an x makes the [1] index below throw.
            string[] tmpRes = fileResolution.Split('x');
            string[] tmpOutResolution = outFileResolution.Split('x');

            foreach (var item in FormatResolutionSettings)
            {
                // Any earlier Id 2 entry is removed first, so running InitInfo again on the same
                // settings objects leaves one source-resolution entry per format.
                ResolutionSetting tmpres1 = item.ResolutionSettings.FirstOrDefault(o => o.Id == 2);
                if (tmpres1 != null)
                {
                    item.ResolutionSettings.Remove(tmpres1);
                }

                foreach (ResolutionSetting resitem in item.ResolutionSettings)
                {
                    resitem.IsSelected = false;
                }
                // The source resolution becomes entry Id 2, inserted at index 0 and selected, so
                // each format starts at the source size.
                ResolutionSetting tmpres2 = new ResolutionSetting(tmpRes[0], tmpRes[1]);
                tmpres2.Id = 2;
                tmpres2.IsSelected = true;
                item.CurrentResolutionSetting=tmpres2;
                item.ResolutionSettings.Insert(0, tmpres2);
            }

            // The output format is matched case-insensitively; if none matches,
            // CurrentFormatSetting keeps its previous value.
            var cufo = FormatResolutionSettings.FirstOrDefault(o => o.Format.ToLower() == outFileFormat.ToLower());
            if (cufo != null)
            {
                CurrentFormatSetting = cufo;

                // Width and Hight are compared as strings with the split output parts; on a match
                // that entry becomes the format's current resolution in place of the source entry.
                var curr = CurrentFormatSetting.ResolutionSettings.FirstOrDefault(o => o.Width.ToString() == tmpOutResolution[0] && o.Hight.ToString() == tmpOutResolution[1]);
                if (curr != null) {
                    curr.IsSelected = true;
                    CurrentFormatSetting.CurrentResolutionSetting = curr;
                }
            }
            CurrentAudioBitrate = fileAudioBitrate;
            CurrentDuration = fileDuration;
            // Bytes are duration times total bitrate divided by 1000 and by 8. For example, 60000
            // with 1,000,000 video and 128,000 audio gives 8,460,000. That byte count is then
            // converted to a size and unit, and CurrentSize keeps the number in that unit.
            CurrentSize = fileDuration * (outFileBitrate + CurrentAudioBitrate) / 1000.0 / 8;
            SizeUnit fileSizeModel = FormatSizeOperate.FormatSizeFromByte((long)CurrentSize, 1);
            CurrentSize = fileSizeModel.Size;
            CurrentUnit = fileSizeModel.Unit;

            // The minimum is 30% of the source bitrate, raised to 100000 when lower and the frame
            // rate is above 1. The maximum is the source bitrate but never below the minimum. For
            // example, a source bitrate of 200,000 gives a range of 100,000 to 200,000.
            double currentMinBitrate = fileBitrate * 0.3;
            if (currentMinBitrate < 100000 && fileFps > 1)
            {
                currentMinBitrate = 100000;
            }
            double currentMaxBitrate = fileBitrate * 1;
            if (currentMaxBitrate < currentMinBitrate)
            {
                currentMaxBitrate = currentMinBitrate;
            }

            // Both limits use the same byte formula as CurrentSize and are expressed in
            // CurrentUnit, so the range and the current value share one unit. SizeDescription
            // shows them as (min-max) followed by the unit.
            MinSize = FormatSizeOperate.ToFileSizeFormatWithoutUnit((long)(fileDuration * (currentMinBitrate + CurrentAudioBitrate) / 1000.0 / 8), CurrentUnit);
            MaxSize = FormatSizeOperate.ToFileSizeFormatWithoutUnit((long)(fileDuration * (currentMaxBitrate + CurrentAudioBitrate) / 1000.0 / 8), CurrentUnit);
            SizeDescription = string.Format("({0}-{1}){2}", MinSize, MaxSize, CurrentUnit);
        }
        #endregion

        #region override
        protected override bool OnOK()
        {
            // CurrentFormatSetting and its CurrentResolutionSetting must both be set, normally by
            // InitInfo, or these lines throw.
            Currentformat = CurrentFormatSetting.Format;
            CurrentResolution = string.Format("{0}x{1}", CurrentFormatSetting.CurrentResolutionSetting.Width, CurrentFormatSetting.CurrentResolutionSetting.Hight);
            return base.OnOK();
        }
        #endregion
    }
}
