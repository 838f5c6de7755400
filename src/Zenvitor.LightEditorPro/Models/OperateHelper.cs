/*
 * Supplies the file extensions the current feature accepts, chosen by the runtime type of the main
 * view model's CurrentFunction, and holds a shared LastFileSelectDir string.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.ViewModels.Operate.ChatVideoViewModels;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.LightEditorPro.Models
{
    public class OperateHelper
    {
        public static string LastFileSelectDir { get; set; }

        /// <summary>
        /// The default video input list, also used when no feature type matches.
        /// </summary>
        public static string[] VideoFormats2 = { ".mp4", ".wmv", ".avi", ".mov", ".mpeg", ".flv", ".vob", ".asf", ".3gp", ".mpg", ".ts", ".mts", ".mkv", ".webm", ".m4v", ".mxf", ".rmvb",".f4v" };
        public static string[] WebVideoFormats = { ".mp4", ".mov", ".m4v", ".mkv", ".webm", ".mp3", ".m4a",  ".wav" };
        public static string[] ChatVideoFormats = { ".mkv", ".mov", ".m4v", ".mp4", ".webm", ".mp3", ".m4a", ".flac", ".wav" };
        public static string[] AIVoiceToTextFormats = { ".mp4", ".wmv", ".m4v", ".mov", ".mkv", ".webm", ".avi", ".mp3", ".aac", ".wav", ".3gp", ".m4a", ".flac" };

        /// <summary>
        /// 文本转音频支持的格式
        /// </summary>
        public static string[] textFormats = { ".txt" };

        /// <summary>
        /// Runs on every read and returns a new List, so changing the result leaves the arrays
        /// unchanged. Checks run in order and the first matching type wins. "is" is false for null,
        /// so a null or unmatched function gets VideoFormats2. For video conversion, the result is
        /// the 18 video extensions followed by the 13 audio ones; touching ConvertFormatOperate
        /// also runs its static constructor on first use.
        /// </summary>
        public static List<string> VideoFormats
        {
            get
            {
                if (ViewModelLocator.Instance.Main.CurrentFunction != null &&
                    ViewModelLocator.Instance.Main.CurrentFunction is VideoConvertViewModel)
                {
                    var d = VideoFormats2.ToList();
                    d.AddRange(ConvertFormatOperate.OutAudioFormats);
                    return d;
                }

                if (ViewModelLocator.Instance.Main.CurrentFunction != null &&
                    ViewModelLocator.Instance.Main.CurrentFunction is AITranslateViewModel)
                {
                    return WebVideoFormats.ToList();
                }
                if (ViewModelLocator.Instance.Main.CurrentFunction != null &&
                 ViewModelLocator.Instance.Main.CurrentFunction is ViewModels.Operate.TextToAudioViewModel.TextToAudioManagerViewModel)
                {
                    return textFormats.ToList();
                }

                if (ViewModelLocator.Instance.Main.CurrentFunction is ChatVideoViewModel) {
                    return ChatVideoFormats.ToList();
                }

                if (ViewModelLocator.Instance.Main.CurrentFunction is AIVoiceToTextViewModel) {
                    return AIVoiceToTextFormats.ToList();
                }

                // 默认视频直接编辑
                return VideoFormats2.ToList();                   

            }
        }
    }
}
