// Stand-in for the third-party gTrackBar control (not served); see the class comment.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar
{
    /// <summary>
    /// Colours of the slider thumb in one state.
    /// </summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ColorPack
    {
        public Color Border { get; set; }

        public Color Face { get; set; }

        public Color Highlight { get; set; }
    }

    /// <summary>
    /// A two-colour gradient along the track.
    /// </summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ColorLinearGradient
    {
        public Color ColorA { get; set; }

        public Color ColorB { get; set; }
    }

    /// <summary>
    /// Stands in for the third-party gTrackBar control, which no package serves: the members the
    /// converter's forms set, drawn plainly. A horizontal track bar: the track left of the thumb in
    /// SliderColorLow, the rest in SliderColorHigh, and a round thumb in ColorUp, ColorHover or
    /// ColorDown.
    /// </summary>
    public class gTrackBar : Control
    {
        public enum eValueDivisor
        {
            e1 = 1,
            e10 = 10,
            e100 = 100,
            e1000 = 1000
        }

        private int _value;
        private int _minValue;
        private int _maxValue = 10;
        private int _suspendValueChanged;
        private bool _valueChangedPending;
        private bool _hover;
        private bool _down;

        public gTrackBar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
        }

        public event EventHandler ValueChanged;

        public ColorPack ColorUp { get; set; } = new ColorPack { Face = Color.SteelBlue, Highlight = Color.White };

        public ColorPack ColorHover { get; set; } = new ColorPack { Face = Color.DodgerBlue, Highlight = Color.White };

        public ColorPack ColorDown { get; set; } = new ColorPack { Face = Color.RoyalBlue, Highlight = Color.White };

        public ColorLinearGradient SliderColorLow { get; set; } = new ColorLinearGradient { ColorA = Color.SteelBlue, ColorB = Color.SteelBlue };

        public ColorLinearGradient SliderColorHigh { get; set; } = new ColorLinearGradient { ColorA = Color.Gray, ColorB = Color.Gray };

        public float SliderWidthLow { get; set; } = 1f;

        public float SliderWidthHigh { get; set; } = 1f;

        public Size SliderSize { get; set; } = new Size(20, 20);

        /// <summary>
        /// Centre of the thumb's highlight as fractions of the thumb, (0.5, 0.5) in the middle.
        /// </summary>
        public PointF SliderHighlightPt { get; set; } = new PointF(0.5f, 0.5f);

        public int SliderIndentAdjust { get; set; }

        public float TickThickness { get; set; } = 1f;

        public Image ThumbImage { get; set; }

        public Image TrackImageLow { get; set; }

        public Image TrackImageHigh { get; set; }

        public Rectangle TrackScaleRectangle { get; set; }

        public bool UpDownShow { get; set; }

        public bool ShowFocus { get; set; }

        public bool JumpToMouse { get; set; }

        public bool FloatValue { get; set; }

        public Font FloatValueFont { get; set; }

        public string Label { get; set; }

        public Font LabelFont { get; set; }

        public Font ValueBoxFont { get; set; }

        public string ValueStrFormat { get; set; }

        public eValueDivisor ValueDivisor { get; set; } = eValueDivisor.e1;

        public float ValueAdjusted { get; set; }

        public int ChangeSmall { get; set; } = 1;

        public int ChangeLarge { get; set; } = 10;

        public int ChangeLargeLarge { get; set; } = 100;

        public int MinValue
        {
            get { return _minValue; }
            set
            {
                _minValue = value;
                if (_maxValue < value) _maxValue = value;
                Value = _value;
                Invalidate();
            }
        }

        public int MaxValue
        {
            get { return _maxValue; }
            set
            {
                _maxValue = value;
                if (_minValue > value) _minValue = value;
                Value = _value;
                Invalidate();
            }
        }

        public int Value
        {
            get { return _value; }
            set
            {
                var clamped = Math.Max(_minValue, Math.Min(_maxValue, value));
                if (_value == clamped) return;
                _value = clamped;
                Invalidate();
                OnValueChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The track area the thumb centre moves along.
        /// </summary>
        public Rectangle SliderRectangle
        {
            get
            {
                var half = SliderSize.Width / 2 + Math.Max(0, SliderIndentAdjust);
                return new Rectangle(Padding.Left + half, Padding.Top, Math.Max(1, ClientSize.Width - Padding.Horizontal - 2 * half), Math.Max(1, ClientSize.Height - Padding.Vertical));
            }
        }

        public void SuspendValueChanged()
        {
            _suspendValueChanged++;
        }

        /// <summary>
        /// Ends a suspension; a change made meanwhile is raised once when raise is true.
        /// </summary>
        public void ResumeValueChanged(bool raise = true)
        {
            if (_suspendValueChanged > 0 && --_suspendValueChanged == 0 && _valueChangedPending)
            {
                _valueChangedPending = false;
                if (raise) ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected virtual void OnValueChanged(EventArgs e)
        {
            if (_suspendValueChanged > 0)
                _valueChangedPending = true;
            else
                ValueChanged?.Invoke(this, e);
        }

        protected float ValueToX(long value)
        {
            var track = SliderRectangle;
            return _maxValue == _minValue ? track.Left : track.Left + track.Width * (float)(value - _minValue) / (_maxValue - _minValue);
        }

        protected long XToValue(float x)
        {
            var track = SliderRectangle;
            return _minValue + (long)Math.Round((x - track.Left) / track.Width * (_maxValue - _minValue));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            var track = SliderRectangle;
            var y = track.Top + track.Height / 2f;
            var x = ValueToX(_value);
            using (var low = new Pen(SliderColorLow?.ColorA ?? ForeColor, Math.Max(1f, SliderWidthLow)))
            using (var high = new Pen(SliderColorHigh?.ColorA ?? BackColor, Math.Max(1f, SliderWidthHigh)))
            {
                g.DrawLine(high, track.Left, y, track.Right, y);
                g.DrawLine(low, track.Left, y, x, y);
            }
            PaintOverTrack(g, track);
            var colors = _down ? ColorDown : _hover ? ColorHover : ColorUp;
            var thumb = new RectangleF(x - SliderSize.Width / 2f, y - SliderSize.Height / 2f, SliderSize.Width, SliderSize.Height);
            if (ThumbImage != null)
                g.DrawImage(ThumbImage, thumb);
            else if (colors != null)
                using (var face = new SolidBrush(colors.Face))
                    g.FillEllipse(face, thumb);
        }

        /// <summary>
        /// Draws between the track and the thumb.
        /// </summary>
        protected virtual void PaintOverTrack(Graphics g, Rectangle track)
        {
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left) return;
            _down = true;
            if (JumpToMouse || Math.Abs(e.X - ValueToX(_value)) <= SliderSize.Width / 2f)
                Value = (int)XToValue(e.X);
            Invalidate();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (_down) Value = (int)XToValue(e.X);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            _down = false;
            Invalidate();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            _hover = true;
            Invalidate();
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            _hover = false;
            Invalidate();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Left || e.KeyCode == Keys.Down) Value -= ChangeSmall;
            else if (e.KeyCode == Keys.Right || e.KeyCode == Keys.Up) Value += ChangeSmall;
            else if (e.KeyCode == Keys.PageDown) Value -= ChangeLarge;
            else if (e.KeyCode == Keys.PageUp) Value += ChangeLarge;
        }
    }
}
