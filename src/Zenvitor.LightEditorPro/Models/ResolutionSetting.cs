/*
 * One preset within a format: a size for video (Type 0) or a quality level and bit rate for audio
 * (Type 1), with a bindable IsSelected flag. Each constructor fills only the half that applies,
 * and Resolution and ToString format it as text.
 */
using System;
using Zenvitor.CommUtilities.Native;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
    public class ResolutionSetting:ViewModelBase
    {
        public int Id { get; set; }
        public string DisplayName { get; set; }
        public int Width { get; set; }
        public int Hight { get; set; }
        public int Type { get; set; } = 0;//视频 0  音频 1
        public int AudioBitRate { get; set; }
        public int AudioQulity { get; set; }

        /// <summary>
        /// For a video preset this is "width*height", so 1280 and 720 give "1280*720". It is empty
        /// when Id is 1 and for every audio preset.
        /// </summary>
        public string Resolution
        {
            get
            {
                if (Type == 0)
                {
                    if (Id == 1)
                    {
                        return "";
                    }
                    else
                    {
                        return string.Format("{0}*{1}", Width, Hight);
                    }
                } 

                return ""; 
            }
        }

        bool isSelected;
        public bool IsSelected
        {
            get { return isSelected; }
            set { Set(() => IsSelected,ref isSelected,value); }
        }

        public ResolutionSetting()
        {
        }

        /// <summary>
        /// Converts attribute text with Convert.ToInt32, where a null string becomes 0 and text
        /// that is not a number throws FormatException.
        /// </summary>
        public ResolutionSetting(string displayName, string width, string hight)
        {
            DisplayName = displayName??"";
            Width = Convert.ToInt32(width ?? "0");
            Hight = Convert.ToInt32(hight ?? "0");
        }
        public ResolutionSetting(string  width, string hight)
        {
            DisplayName = "";
            Width = Convert.ToInt32(width ?? "0");
            Hight = Convert.ToInt32(hight ?? "0");
        }
        /// <summary>
        /// The label is the localized text for "Qulity" plus the level, then a full-width comma and
        /// the rate; level 0 with 320 ends in "，320Kbps".
        /// </summary>
        public ResolutionSetting(int audioQulity, int audioBitRate)
        {
            DisplayName = Lang.Get(string.Format("Qulity{0}", audioQulity))+ "，" + audioBitRate.ToString() + "Kbps";
            AudioQulity = audioQulity;
            AudioBitRate = audioBitRate;
            Type = 1;
        }

        /// <summary>
        /// Video presets show "width*height", except Id 2, which shows the localized
        /// source-resolution text; audio presets show "quality,bitrate", for example "0,320".
        /// </summary>
        public override string ToString()
        {
            if (Type == 0)
            {
                if (Id == 2)
                {
                    return  Lang.Get("sourceFileResolution");
                }
                return string.Format("{0}*{1}",Width, Hight);
            }
            else
            {
                return string.Format("{0},{1}", AudioQulity, AudioBitRate);
            }
        }
    }
}
