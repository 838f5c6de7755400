/*
 * Extends a subtitle style with layout values kept out of JSON and gives each instance its own
 * GUID. A change to Bottom updates the position before change listeners are notified.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using Newtonsoft.Json;

namespace Zenvitor.Media.Editing.Model
{
    public class SegmentText : SubtitleDataStyle
    {
        [JsonIgnore]
        public string OnlyId { get; set; } = Guid.NewGuid().ToString();

        [JsonIgnore]
        public int AssLayer { get; set; }

        [JsonIgnore]
        public double AssPersent { get; set; } = 1;

        [JsonIgnore]
        public string AssText { get; set; } = "";

        [JsonIgnore]
        public Point AssRect { get; set; } = new Point(20, 20);

        [JsonIgnore]
        public double AssWidth;

        [JsonIgnore]
        public double AssHeight;

        [JsonIgnore]
        public double AssRight = 20;

        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            // Only Bottom has an effect; RefreshPosition runs before the base notification, so
            // listeners already see the updated AssRect.
            switch (propertyName)
            {
                case "Bottom":
                    RefreshPosition();
                    break;
                case "Foreground":
                    break;
                default:
                    break;
            }

            base.RaisePropertyChanged(propertyName);
        }

        public void RefreshPosition()
        {
            // Only arrangement mode 3 moves the text, to x 20 and y Bottom, with AssRight reset to
            // 20; other modes leave the position untouched.
            if (this.ArrangementMode == 3)
            {
                this.AssRect = new Point(20, Bottom);
                this.AssRight = 20;
            }
        }
    }
}
