/*
 * Describes one output format, its list of presets and the preset currently chosen, so a view can
 * bind a format picker and a preset picker. The constructor supplies an empty preset list, which
 * ConvertFormatOperate fills; ToString returns Format.
 */
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
    public class FormatResolutionSetting:ViewModelBase
    {
        public string Format { get; set; }
        public string Extension { get; set; }
        public int Type { get; set; }//视频 0 音频 1

        private ResolutionSetting currentResolutionSetting;
        /// <summary>
        /// The value is stored as given and is not checked against ResolutionSettings.
        /// </summary>
        public ResolutionSetting CurrentResolutionSetting
        {
            get { return currentResolutionSetting; }
            set { Set(() => CurrentResolutionSetting,ref currentResolutionSetting,value); }
        }

        private ObservableCollection<ResolutionSetting> resolutionSetting;
        public ObservableCollection<ResolutionSetting> ResolutionSettings
        {
            get { return resolutionSetting; }
            set { Set(() => ResolutionSettings, ref resolutionSetting, value); }
        }

        public FormatResolutionSetting()
        {
            ResolutionSettings=new ObservableCollection<ResolutionSetting>();
        }

        public override string ToString()
        {
            return Format;
        }
    }
}
