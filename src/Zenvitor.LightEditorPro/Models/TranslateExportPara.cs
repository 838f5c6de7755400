namespace Zenvitor.LightEditorPro.Models
{
    /// <summary>
    /// Export options as integer codes. The meanings are listed in each property's summary.
    /// </summary>
    public class TranslateExportPara
    {
        /// <summary>
        /// 0:视频+字幕 1：视频 2：字幕 3：音频
        /// </summary>
        public int ExportType { get; set; }

        /// <summary>
        /// 0:无 1：保留原声 2：叠加原声 3：替换原声
        /// </summary>
        public int MergeAudioType { get; set; }

        /// <summary>
        /// 原视频是否有字幕
        /// </summary>
        public bool IsWithSubtitle { get; set; }

        
        /// <summary>
        ///0 不保留 1 保留单语言 2 保留双语言
        /// </summary>
        public int VideoSubtitleType { get; set; }

        /// <summary>
        /// 1：单语言原文 2：单语言译文 3：双语言
        /// </summary>
        public int SubtitleType { get; set; }

        /// <summary>
        /// 保存格式
        /// </summary>
        public string FileFormat { get; set; }
    }
}
