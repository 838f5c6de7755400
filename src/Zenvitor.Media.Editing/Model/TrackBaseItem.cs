/*
 * Base for an item placed on a timeline track. It keeps the horizontal position and width, a
 * separate stretch-start position, stretch and selection flags, width limits and a duration.
 * Position, width and both flags go through the base class's Set helper; the limits and Duration
 * are plain properties. The three virtual methods do nothing here, and derived items override
 * them.
 */
namespace Zenvitor.Media.Editing.Model
{
    using System.Windows;

    public class TrackBaseItem : NotifyModelBase
    {
        private double stretchTrackLeft = 0;
        private bool isStretch = false;
        private double trackLeft = 0;
        private double trackWidth = 100;
        private bool isSelected;

        /// <summary>
        /// 伸缩区间左侧位置
        /// </summary>
        public double StretchTrackLeft
        {
            get => this.stretchTrackLeft;
            set => this.Set("StretchTrackLeft", ref this.stretchTrackLeft, value);
        }

        /// <summary>
        /// 最近一次拉伸的轨道
        /// </summary>
        public bool IsStretch
        {
            get => this.isStretch;
            set => this.Set("IsStretch", ref this.isStretch, value);
        }

        /// <summary>
        /// 轨道左侧位置
        /// </summary>
        public double TrackLeft
        {
            get => this.trackLeft;
            set => this.Set("TrackLeft", ref this.trackLeft, value);
        }


        /// <summary>
        /// 轨道宽度
        /// </summary>
        public double TrackWidth
        {
            get => this.trackWidth; set => this.Set("TrackWidth", ref this.trackWidth, value);
        }


        /// <summary>
        /// 最大轨道宽度
        /// </summary>
        public double MaxTrackWidth { get; set; } = 100;

        /// <summary>
        /// 最小轨道宽度
        /// </summary>
        public double MinTrackWidth { get; set; } = 1;

        public double Duration { get; set; } = 0;

        public bool IsSelected { get => isSelected; set => Set("IsSelected", ref isSelected, value); }



        /// <summary>
        /// This is empty in the base, and the base does not interpret the -1 default of trackRight
        /// (or of trackleft below).
        /// </summary>
        public virtual void SetDuration(double trackwidth, double trackRight = -1, bool fromLeftEdge = false)
        {

        }

        public virtual void SetTrackValue(double trackwidth, double trackleft = -1, bool flag = false)
        {

        }

        public virtual void FrameRateChanged()
        {

        }
    }
}
