/*
 * Represents one subtitle line as a timeline item whose time range (BeginTime and EndTime, treated
 * as milliseconds) and track position (TrackLeft and TrackWidth, in frames at
 * EditeOperate.Instance.FrameRate) are kept in step. The constructor derives track values from the
 * times, while SetTrackValue and RaisePropertyChanged go the other way and turn track edits back
 * into times. Display text can join this line with a second SubtitleInfo, and several flags hold
 * editing, search, translation and highlight state for bound views.
 */
using System;
using System.Windows;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Zenvitor.Media.Editing.Model
{
    public class SubtitleInfo : TrackBaseItem
    {
        public string OnlyId { get; set; } = Guid.NewGuid().ToString();
        public string BackgroundOnlyId { get; set; } = Guid.NewGuid().ToString();

        public object InputTextBox { get; set; }

        public string OriginalSETime { get; set; }

        public string Text
        {
            get => text;
            set => Set("Text", ref text, value);
        }

        string text = "";

        public SubtitleInfo OtherSubtitleInfo
        {
            get { return otherSubtitleInfo; }
            set => Set("OtherSubtitleInfo", ref otherSubtitleInfo, value);
        }

        SubtitleInfo otherSubtitleInfo;


        public bool IsDouble
        {
            get { return isDouble; }
            set => Set("IsDouble", ref isDouble, value);
        }

        bool isDouble;

        /// <summary>
        /// Joins the second line under this one only when IsDouble is set and the other text is
        /// non-empty; "Hi" and "Salut" give "Hi\nSalut".
        /// </summary>
        public string FinalText
        {
            get
            {
                if (!string.IsNullOrEmpty(OtherSubtitleInfo?.Text) && IsDouble)
                {
                    return Text + "\n" + OtherSubtitleInfo?.Text;
                }

                return Text;
            }
        }

        /// <summary>
        /// Same join as FinalText but without the IsDouble check.
        /// </summary>
        public string FinalText2
        {
            get
            {
                if (!string.IsNullOrEmpty(OtherSubtitleInfo?.Text))
                {
                    return Text + "\n" + OtherSubtitleInfo?.Text;
                }

                return Text;
            }
        }

        public long BeginTime
        {
            get => beginTime;
            set => Set("BeginTime", ref beginTime, value);
        }

        long beginTime;

        public long EndTime
        {
            get => endTime;
            set => Set("EndTime", ref endTime, value);
        }

        long endTime;
        public bool CanInput
        {
            get { return canInput; }
            set => Set("CanInput", ref canInput, value);
        }

        bool canInput;

        public bool HasSearched
        {
            get { return hasSearched; }
            set => Set("HasSearched", ref hasSearched, value);
        }

        bool hasSearched;

        public bool HasDeal
        {
            get { return hasDeal; }
            set => Set("HasDeal", ref hasDeal, value);
        }

        bool hasDeal;

        public bool IsTranslating
        {
            get { return isTranslating; }
            set => Set("IsTranslating", ref isTranslating, value);
        }

        bool isTranslating;


        public double AssWidth, AssHeight;

        public SubtitleInfo(long beginTime, long endTime, string text)
        {
            BeginTime = beginTime;
            EndTime = endTime;
            // Keeps the starting range as text, e.g. 2000 and 5000 give "2000-5000", before later
            // edits change BeginTime or EndTime.
            OriginalSETime = $"{beginTime}-{endTime}";
            Text = text;
            RefreshTrackValue();
        }

        public string HighlightText
        {
            get { return highlightText; }
            set => Set("HighlightText", ref highlightText, value);
        }

        string highlightText = "";


        public int HighlightIndex
        {
            get { return highlightIndex; }
            set => Set("HighlightIndex", ref highlightIndex, value);
        }

        int highlightIndex = -1;

        /// <summary>
        /// A width above MaxTrackWidth is ignored outright rather than clamped; otherwise a
        /// trackleft of -1 keeps the current left, the width is raised to at least MinTrackWidth,
        /// and the times are recomputed from the new track values.
        /// </summary>
        public override void SetTrackValue(double trackwidth, double trackleft = -1, bool flag = false)
        {
            if (MaxTrackWidth >= trackwidth)
            {
                if (trackleft != -1)
                {
                    TrackLeft = Convert.ToDouble(trackleft);
                }

                TrackWidth = Convert.ToDouble(Math.Min(MaxTrackWidth, Math.Max(MinTrackWidth, trackwidth)));
                RefreshTimeValue();
            }
        }

        /// <summary>
        /// Seconds times frame rate: BeginTime 2000 and EndTime 5000 at 25 fps give TrackLeft 50
        /// and TrackWidth 75.
        /// </summary>
        public void RefreshTrackValue()
        {
            TrackLeft = (BeginTime / 1000.0) * EditeOperate.Instance.FrameRate;
            TrackWidth = ((EndTime - BeginTime) / 1000.0) * EditeOperate.Instance.FrameRate;
        }

        /// <summary>
        /// Inverse of RefreshTrackValue; Convert.ToInt64 rounds to the nearest whole millisecond
        /// rather than truncating, so TrackLeft 50 and TrackWidth 75 at 25 fps give back 2000 and
        /// 5000.
        /// </summary>
        public void RefreshTimeValue()
        {
            BeginTime = Convert.ToInt64(TrackLeft * 1000.0 / EditeOperate.Instance.FrameRate);
            EndTime = Convert.ToInt64((TrackLeft + TrackWidth) * 1000.0 / EditeOperate.Instance.FrameRate);
        }

        /// <summary>
        /// Keeps times following track edits: a TrackLeft notice recomputes only BeginTime, and a
        /// TrackWidth notice recomputes EndTime from left plus width, so a move alone leaves
        /// EndTime where it was.
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            if (propertyName == "TrackLeft")
            {
                BeginTime = Convert.ToInt64(TrackLeft / EditeOperate.Instance.FrameRate * 1000.0);
                return;
            }

            if (propertyName == "TrackWidth")
            {
                EndTime = Convert.ToInt64((TrackLeft + TrackWidth) / EditeOperate.Instance.FrameRate * 1000.0);
                return;
            }
        }
    }
}
