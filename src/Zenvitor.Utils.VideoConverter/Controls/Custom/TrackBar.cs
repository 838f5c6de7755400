using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    /// <summary>
    /// Track bar that can also hold clip ranges (the trim sections of the editor). The selected
    /// range is edited through ClipRangeLow/ClipRangeHigh, each limited by its neighbours and the
    /// bar's ends.
    /// </summary>
    public class TrackBar : Infrastructure.ThirdParty.gTrackBar.gTrackBar
    {
        private bool _enableClipRanges;
        private bool _isKeepSections = true;

        public TrackBar()
        {
            ClipRanges.ListChanged += (sender, args) =>
            {
                if (args.ListChangedType == ListChangedType.ItemAdded && ClipRanges[args.NewIndex].Selected)
                    ClipRanges.Where(range => range != ClipRanges[args.NewIndex]).ToList().ForEach(range => range.Selected = false);
                RaiseClipRangesChanged();
            };
        }

        public BindingList<ClipRange> ClipRanges { get; } = new BindingList<ClipRange>();

        public Image ClipRangeImageLow { get; set; }

        public Image ClipRangeImageHigh { get; set; }

        public bool EnableClipRanges
        {
            get { return _enableClipRanges; }
            set
            {
                _enableClipRanges = value;
                Invalidate();
            }
        }

        /// <summary>
        /// True when the ranges are the parts kept, false when they are the parts cut out.
        /// </summary>
        public bool IsKeepSections
        {
            get { return _isKeepSections; }
            set
            {
                _isKeepSections = value;
                Invalidate();
            }
        }

        public ClipRange SelectedClipRange => ClipRanges.FirstOrDefault(range => range.Selected);

        public long ClipRangeLow
        {
            get { return SelectedClipRange?.Left ?? 0L; }
            set
            {
                var range = SelectedClipRange;
                if (range == null) return;
                range.Left = Math.Max(MinClipRangeLow, Math.Min(MaxClipRangeLow, value));
                RaiseClipRangesChanged();
            }
        }

        public long ClipRangeHigh
        {
            get { return SelectedClipRange?.Right ?? 0L; }
            set
            {
                var range = SelectedClipRange;
                if (range == null) return;
                range.Right = Math.Max(MinClipRangeHigh, Math.Min(MaxClipRangeHigh, value));
                RaiseClipRangesChanged();
            }
        }

        /// <summary>
        /// The left edge may go down to just after the previous range's end.
        /// </summary>
        public long MinClipRangeLow
        {
            get
            {
                var range = SelectedClipRange;
                return range == null ? MinValue : ClipRanges.Where(other => other != range && other.Right <= range.Left).Select(other => other.Right + 1).DefaultIfEmpty(MinValue).Max();
            }
        }

        public long MaxClipRangeLow => SelectedClipRange?.Right ?? MaxValue;

        public long MinClipRangeHigh => SelectedClipRange?.Left ?? MinValue;

        /// <summary>
        /// The right edge may go up to just before the next range's start.
        /// </summary>
        public long MaxClipRangeHigh
        {
            get
            {
                var range = SelectedClipRange;
                return range == null ? MaxValue : ClipRanges.Where(other => other != range && other.Left >= range.Right).Select(other => other.Left - 1).DefaultIfEmpty(MaxValue).Min();
            }
        }

        /// <summary>
        /// Raised before and after the clip range properties are announced, so that controls bound
        /// to them can tell their updates from the user's.
        /// </summary>
        public event EventHandler ClipRangesChanging;

        public event EventHandler ClipRangesChanged;

        public event EventHandler ClipRangeLowChanged;

        public event EventHandler ClipRangeHighChanged;

        public event EventHandler MinClipRangeLowChanged;

        public event EventHandler MaxClipRangeLowChanged;

        public event EventHandler MinClipRangeHighChanged;

        public event EventHandler MaxClipRangeHighChanged;

        /// <summary>
        /// Announces the range properties through their XxxChanged events, which data bindings
        /// listen to: the limits first, then the values.
        /// </summary>
        private void RaiseClipRangesChanged()
        {
            ClipRangesChanging?.Invoke(this, EventArgs.Empty);
            foreach (var handler in new[] { MinClipRangeLowChanged, MaxClipRangeLowChanged, MinClipRangeHighChanged, MaxClipRangeHighChanged, ClipRangeLowChanged, ClipRangeHighChanged, ClipRangesChanged })
                handler?.Invoke(this, EventArgs.Empty);
            Invalidate();
        }

        protected override void PaintOverTrack(Graphics g, Rectangle track)
        {
            if (!EnableClipRanges) return;
            foreach (var range in ClipRanges)
            {
                var body = new RectangleF(ValueToX(range.Left), track.Top + track.Height / 4f, Math.Max(1f, ValueToX(range.Right) - ValueToX(range.Left)), track.Height / 2f);
                range.RangeBody = body;
                range.SelectorLeft = new RectangleF(body.Left - 3, body.Top, 6, body.Height);
                range.SelectorRight = new RectangleF(body.Right - 3, body.Top, 6, body.Height);
                using (var brush = new SolidBrush(Color.FromArgb(range.Selected ? 160 : 96, IsKeepSections ? Color.DodgerBlue : Color.IndianRed)))
                    g.FillRectangle(brush, body);
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (EnableClipRanges && e.Button == MouseButtons.Left)
            {
                var hit = ClipRanges.FirstOrDefault(range => range.RangeBody.Contains(e.Location));
                if (hit != null && !hit.Selected)
                {
                    ClipRanges.ToList().ForEach(range => range.Selected = range == hit);
                    RaiseClipRangesChanged();
                }
            }
            base.OnMouseDown(e);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (EnableClipRanges && e.KeyCode == Keys.Delete && SelectedClipRange != null)
                ClipRanges.Remove(SelectedClipRange);
            else
                base.OnKeyDown(e);
        }
    }
}
