using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Overlay;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// TimeLine是Editor从外部传送给MediaLib的唯一参数包，用于完整描述一个视频编辑任务。TimeLine由几条子轨道构成，分别处理不同类型的媒体。
    /// </summary>
    public class TimeLine
    {
        /// <summary>
        /// 子视频轨:为画中画轨道
        /// </summary>
        public SubVideoContext[] SubVideoTrack { get; set; }

        /// <summary>
        /// 视频轨:为视频内容的轨道
        /// </summary>
        public VideoContext[] VideoTrack { get; set; }

        /// <summary>
        /// 文本轨:为文字轨道
        /// </summary>
        public TextVideoContext[] TextVideoTrack { get; set; }

        /// <summary>
        /// 滤镜轨:为滤镜内容的轨道
        /// </summary>
        public FilterContext[] FilterTrack { get; set; }

        /// <summary>
        /// 音频轨:为音频内容的轨道
        /// </summary>
        public AudioContext[] AudioTrack { get; set; }

        /// <summary>
        /// 覆盖轨:为覆盖内容的轨道
        /// </summary>
        public SubVideoContext[] OverlayTrack { get; set; }

        /// <summary>
        /// 字幕轨:为字幕内容的轨道
        /// </summary>
        public AssContext[] AssTrack { get; set; }

        /// <summary>
        /// 背景颜色
        /// </summary>
        public uint BackColor { get; set; }
    }
}
