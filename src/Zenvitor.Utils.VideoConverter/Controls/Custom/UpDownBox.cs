using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    /// <summary>
    /// A spin box for any numeric type: a text box with up and down arrows. Subclasses choose
    /// how the value is shown (Format), read back (Parse), limited (Truncate) and typed
    /// (KeyPressCanUse).
    /// </summary>
    [CLSCompliant(false)]
    public class UpDownBox<T> : UserControl where T : struct, IComparable<T>
    {
        private readonly TextBox _textBox;
        private readonly Button _buttonUp;
        private readonly Button _buttonDown;
        private T _value;
        private T _minValue;
        private T _maxValue;
        private int _suspendValueChanged;
        private T? _valueBeforeSuspend;
        private Orientation _orientation = Orientation.Vertical;
        private bool _updatingText;

        public UpDownBox()
        {
            _textBox = new TextBox { BorderStyle = BorderStyle.None, TextAlign = HorizontalAlignment.Left };
            _buttonUp = new Button { FlatStyle = FlatStyle.Flat, TabStop = false, BackgroundImageLayout = ImageLayout.Center };
            _buttonDown = new Button { FlatStyle = FlatStyle.Flat, TabStop = false, BackgroundImageLayout = ImageLayout.Center };
            _buttonUp.FlatAppearance.BorderSize = _buttonDown.FlatAppearance.BorderSize = 0;
            _buttonUp.Click += (sender, args) => Value = Add(Value, Increment, 1);
            _buttonDown.Click += (sender, args) => Value = Add(Value, Increment, -1);
            _textBox.KeyPress += (sender, args) => args.Handled = !char.IsControl(args.KeyChar) && !KeyPressCanUse(args.KeyChar);
            _textBox.KeyDown += (sender, args) =>
            {
                if (args.KeyCode == Keys.Up) Value = Add(Value, Increment, 1);
                else if (args.KeyCode == Keys.Down) Value = Add(Value, Increment, -1);
                else if (args.KeyCode == Keys.Enter) CommitText();
            };
            _textBox.TextChanged += (sender, args) =>
            {
                if (SetValueOnTextChanged && !_updatingText) SetValue(Truncate(Parse(_textBox.Text)), false);
            };
            _textBox.Leave += (sender, args) => CommitText();
            Controls.AddRange(new Control[] { _textBox, _buttonUp, _buttonDown });
            _maxValue = (T)Convert.ChangeType(100, typeof(T), CultureInfo.InvariantCulture);
            _increment = (T)Convert.ChangeType(1, typeof(T), CultureInfo.InvariantCulture);
            UpdateText();
        }

        public event EventHandler<DataChangedEventArgs<T>> ValueChanged;

        private T _increment;

        public T Increment
        {
            get { return _increment; }
            set { _increment = value; }
        }

        /// <summary>
        /// When set, typing changes Value at once; otherwise on Enter or leaving the box.
        /// </summary>
        public bool SetValueOnTextChanged { get; set; }

        public T Value
        {
            get { return _value; }
            set { SetValue(Truncate(value), true); }
        }

        public T MinValue
        {
            get { return _minValue; }
            set
            {
                _minValue = value;
                Value = _value;
            }
        }

        public T MaxValue
        {
            get { return _maxValue; }
            set
            {
                _maxValue = value;
                Value = _value;
            }
        }

        public Orientation Orientation
        {
            get { return _orientation; }
            set
            {
                _orientation = value;
                PerformLayout();
            }
        }

        public HorizontalAlignment TextAlign
        {
            get { return _textBox.TextAlign; }
            set { _textBox.TextAlign = value; }
        }

        public Color BorderColor { get; set; }

        public Color NormalBackColor
        {
            get { return _normalBackColor; }
            set
            {
                _normalBackColor = value;
                OnBackColorChanged(EventArgs.Empty);
            }
        }

        private Color _normalBackColor;

        public Color HoverBackColor { get; set; }

        public Color DownBackColor { get; set; }

        public Color DisableBackColor { get; set; }

        public Image ImageArrowUp
        {
            get { return _buttonUp.BackgroundImage; }
            set { _buttonUp.BackgroundImage = value; }
        }

        public Image ImageArrowDown
        {
            get { return _buttonDown.BackgroundImage; }
            set { _buttonDown.BackgroundImage = value; }
        }

        public override string Text
        {
            get { return _textBox.Text; }
            set { _textBox.Text = value; }
        }

        public void SuspendValueChanged()
        {
            if (_suspendValueChanged++ == 0) _valueBeforeSuspend = _value;
        }

        /// <summary>
        /// Ends a suspension; when raise is true and the value changed meanwhile, ValueChanged is
        /// raised once with the value from before the suspension.
        /// </summary>
        public void ResumeValueChanged(bool raise = true)
        {
            if (_suspendValueChanged == 0 || --_suspendValueChanged > 0) return;
            var old = _valueBeforeSuspend ?? _value;
            _valueBeforeSuspend = null;
            if (raise && !Equals(old, _value)) OnValueChanged(DataChangedEventArgs.Create(old, _value));
        }

        /// <summary>
        /// Raises ValueChanged for the current value, e.g. to refresh what depends on it.
        /// </summary>
        public void OnValueChanged()
        {
            OnValueChanged(DataChangedEventArgs.Create(_value, _value));
        }

        protected virtual void OnValueChanged(DataChangedEventArgs<T> e)
        {
            if (_suspendValueChanged == 0) ValueChanged?.Invoke(this, e);
        }

        protected virtual string Format(T value) => Convert.ToString(value, CultureInfo.InvariantCulture);

        /// <summary>
        /// Text that is not a number keeps the current value.
        /// </summary>
        protected virtual T Parse(string text)
        {
            try
            {
                return (T)Convert.ChangeType(text, typeof(T), CultureInfo.InvariantCulture);
            }
            catch
            {
                return _value;
            }
        }

        protected virtual T Truncate(T value) => value.CompareTo(_minValue) < 0 ? _minValue : value.CompareTo(_maxValue) > 0 ? _maxValue : value;

        protected virtual bool KeyPressCanUse(char keyChar) => char.IsDigit(keyChar) || keyChar == '-';

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            var rect = ClientRectangle;
            rect.Inflate(-1, -1);
            var arrow = Math.Min(16, rect.Height);
            if (_orientation == Orientation.Vertical)
            {
                _buttonUp.Bounds = new Rectangle(rect.Right - arrow, rect.Top, arrow, rect.Height / 2);
                _buttonDown.Bounds = new Rectangle(rect.Right - arrow, rect.Top + rect.Height / 2, arrow, rect.Height - rect.Height / 2);
                _textBox.Bounds = new Rectangle(rect.Left + 2, rect.Top + (rect.Height - _textBox.PreferredHeight) / 2, Math.Max(1, rect.Width - arrow - 4), _textBox.PreferredHeight);
            }
            else
            {
                _buttonDown.Bounds = new Rectangle(rect.Left, rect.Top, arrow, rect.Height);
                _buttonUp.Bounds = new Rectangle(rect.Right - arrow, rect.Top, arrow, rect.Height);
                _textBox.Bounds = new Rectangle(rect.Left + arrow + 2, rect.Top + (rect.Height - _textBox.PreferredHeight) / 2, Math.Max(1, rect.Width - 2 * arrow - 4), _textBox.PreferredHeight);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var back = new SolidBrush(Enabled ? NormalBackColor.IsEmpty ? BackColor : NormalBackColor : DisableBackColor.IsEmpty ? BackColor : DisableBackColor))
                e.Graphics.FillRectangle(back, ClientRectangle);
            if (!BorderColor.IsEmpty)
                using (var pen = new Pen(BorderColor))
                    e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
        }

        protected override void OnBackColorChanged(EventArgs e)
        {
            base.OnBackColorChanged(e);
            // A text box cannot be transparent, so it takes the first opaque colour.
            _textBox.BackColor = new[] { NormalBackColor, BackColor, SystemColors.Window }.First(color => color.A == 255);
        }

        protected override void OnForeColorChanged(EventArgs e)
        {
            base.OnForeColorChanged(e);
            _textBox.ForeColor = ForeColor;
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            Value = Add(Value, Increment, Math.Sign(e.Delta));
        }

        private void CommitText()
        {
            SetValue(Truncate(Parse(_textBox.Text)), true);
        }

        private void SetValue(T value, bool updateText)
        {
            var old = _value;
            _value = value;
            if (updateText || !SetValueOnTextChanged) UpdateText();
            if (!Equals(old, value)) OnValueChanged(DataChangedEventArgs.Create(old, value));
        }

        private void UpdateText()
        {
            _updatingText = true;
            try
            {
                var text = Format(_value);
                if (_textBox.Text != text) _textBox.Text = text;
            }
            finally
            {
                _updatingText = false;
            }
        }

        private static T Add(T value, T step, int sign)
        {
            var sum = Convert.ToDecimal(value, CultureInfo.InvariantCulture) + sign * Convert.ToDecimal(step, CultureInfo.InvariantCulture);
            return (T)Convert.ChangeType(sum, typeof(T), CultureInfo.InvariantCulture);
        }
    }
}
