/*
 * Holds one chosen output format with its size or audio quality; only DisplayName raises change
 * notifications.
 */
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
    public class FormatResolution : ViewModelBase
    {
       
        public int Type { get; set; }//视频 0  音频 1
        public string Extension { get; set; }
        public string Format { get; set; }
        public int Width { get; set; }
        public int Hight { get; set; }
        public int AudioBitRate { get; set; }
        public int AudioQulity { get; set; }

        private string displayName;
        public string DisplayName
        {
            get { return displayName; }
            set { Set(() => DisplayName,ref displayName,value); }
        }

        /// <summary>
        /// Copies every value except Type from the argument. Only the DisplayName setter notifies,
        /// so bindings to the other properties are not refreshed by a copy.
        /// </summary>
        public void Copy(FormatResolution formatResolution)
        {
            Extension = formatResolution.Extension;
            Width = formatResolution.Width;
            Hight = formatResolution.Hight;
            DisplayName = formatResolution.DisplayName;
            Format = formatResolution.Format;
            AudioBitRate = formatResolution.AudioBitRate;
            AudioQulity = formatResolution.AudioQulity;
        }
    }
}
