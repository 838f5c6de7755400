/*
 * Attached behaviour that turns a TimeSpanEx spin box into a masked time editor where one digit is
 * selected at a time. The change callbacks fetch each control's TimeSpanTextBoxBehaviour through
 * GetTimeTextBoxBehaviour, creating it on first use, and the constructor hooks typing, keys,
 * paste, selection, spin, wheel and focus events. MaxTimeSpanChanged builds _formatString and
 * _maxCharacterValues from TimeFormat and renders Value into the text. ReplaceDigit and
 * ChangeValueDependingOnLocaton edit the text, clamp it to _minTimeSpan and _maxTimeSpan, and
 * write Value back, which re-renders through OnValueChanged. IsOperate marks an editing session
 * whose result is copied into LastValue on focus loss or Enter.
 */
namespace Zenvitor.LightEditorPro.Controls
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using Xceed.Wpf.Toolkit;

    public class TimeSpanTextBoxBehaviour
    {
        /// <summary>
        /// Initial mask only; the constructor's MaxTimeSpanChanged call replaces _formatString
        /// straight away with one built from TimeFormat.
        /// </summary>
        private const string DefaultMask = "hh:mm:ss.ff";

        private readonly TimeSpanEx _textBox;
        private bool _isBusy;
        /// <summary>
        /// Per-character layout of the text: the letter at each index (h, m, s, f, e) names the
        /// unit of the digit shown there, so caret positions map to units. Trailing spaces let
        /// ChangeValueDependingOnLocaton look two characters ahead without running off the end, and
        /// TimeSpanFormat trims them from the displayed text.
        /// </summary>
        private string _formatString;


        /// <summary>
        /// Display precision: Seconds shows hh:mm:ss, the three fraction members add one to three
        /// digits after a dot, Minutes shows hh:mm, and Frames adds two digits counting 50 ms
        /// frames.
        /// </summary>
        public enum TimerFormats
        {
            Seconds = 0,
            Seconds10Ths,
            Seconds100Ths,
            Seconds1000Ths,
            Minutes,
            Frames
        }

        /// <summary>
        /// Cached TimeFormat used when parsing; MaxTimeSpanChanged reads the attached property
        /// itself when it builds the mask.
        /// </summary>
        private TimerFormats _timerFormat;

        public static readonly DependencyProperty IsOperateProperty =
              DependencyProperty.RegisterAttached("IsOperate", typeof(bool),
              typeof(TimeSpanTextBoxBehaviour), new UIPropertyMetadata(false, OnIsOperateChanged));

        public static bool GetIsOperate(Control o)
        {
            return (bool)o.GetValue(IsOperateProperty);
        }

        public static void SetIsOperate(Control o, bool value)
        {
            o.SetValue(IsOperateProperty, value);
        }

        private static void OnIsOperateChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            // Only turning IsOperate on acts: it focuses the box and, if no snapshot is held
            // (initialTimeSpan is zero), records the current Value so LostFocusOperate can tell
            // whether the session changed it.
            if ((bool)e.NewValue)
            {
                TimeSpanEx spanEx = dependencyObject as TimeSpanEx;
                if (spanEx != null)
                {
                    spanEx.Focus();

                    TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(dependencyObject);
                    if (behaviour.initialTimeSpan == TimeSpan.Zero)
                    {
                        behaviour.initialTimeSpan = GetValue(spanEx);
                    }
                }
            }
        }


        /// <summary>
        /// Committed result of an IsOperate session; written only by LostFocusOperate, and only
        /// when Value differs from the session's starting snapshot.
        /// </summary>
        public static readonly DependencyProperty LastValueProperty =
              DependencyProperty.RegisterAttached("LastValue", typeof(TimeSpan),
              typeof(TimeSpanTextBoxBehaviour), new UIPropertyMetadata(new TimeSpan(0, 0, 0)));

        public static TimeSpan GetLastValue(Control o)
        {
            return (TimeSpan)o.GetValue(LastValueProperty);
        }

        public static void SetLastValue(Control o, TimeSpan value)
        {
            o.SetValue(LastValueProperty, value);
        }


        /// <summary>
        /// Upper clamp for every edit; mirrors MaxTime and starts at the same value, because a
        /// metadata default never raises OnMaxTimeChanged.
        /// </summary>
        private TimeSpan _maxTimeSpan = new TimeSpan(23, 59, 59);

        public static readonly DependencyProperty MaxTimeProperty =
               DependencyProperty.RegisterAttached("MaxTime", typeof(TimeSpan),
               typeof(TimeSpanTextBoxBehaviour), new UIPropertyMetadata(new TimeSpan(23, 59, 59), OnMaxTimeChanged));

        public static TimeSpan GetMaxTime(Control o)
        {
            return (TimeSpan)o.GetValue(MaxTimeProperty);
        }

        public static void SetMaxTime(Control o, TimeSpan value)
        {
            o.SetValue(MaxTimeProperty, value);
        }

        private static void OnMaxTimeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.MaxTimeSpanChanged((TimeSpan)e.NewValue);
        }


        /// <summary>
        /// Lower clamp for every edit. It starts at zero while MinTime's metadata default is 50
        /// seconds (the four-argument TimeSpan constructor takes days, hours, minutes, seconds); a
        /// default does not raise OnMinTimeChanged, so zero applies until MinTime is set on the
        /// control.
        /// </summary>
        private TimeSpan _minTimeSpan = TimeSpan.Zero;

        public static readonly DependencyProperty MinTimeProperty =
         DependencyProperty.RegisterAttached("MinTime", typeof(TimeSpan),
         typeof(TimeSpanTextBoxBehaviour), new UIPropertyMetadata(new TimeSpan(0, 0, 0, 50), OnMinTimeChanged));

        public static TimeSpan GetMinTime(Control o)
        {
            return (TimeSpan)o.GetValue(MinTimeProperty);
        }

        public static void SetMinTime(Control o, TimeSpan value)
        {
            o.SetValue(MinTimeProperty, value);
        }

        private static void OnMinTimeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.MinTimeSpanChanged((TimeSpan)e.NewValue);
        }

        private void MinTimeSpanChanged(TimeSpan timeSpan)
        {
            _minTimeSpan = timeSpan;
        }


        /// <summary>
        /// Highest digit allowed at each text index when typing, built by MaxTimeSpanChanged and
        /// read by TestCaretAtEnd.
        /// </summary>
        private string _maxCharacterValues = string.Empty;
        /// <summary>
        /// Milliseconds per unit step on an 'f' digit, before the tens or hundreds weight; for
        /// Seconds100Ths it is 10, so the first fraction digit steps by 10 × 10 = 100 ms and the
        /// second by 10 ms.
        /// </summary>
        private double _millisecondAdjustment = 100.0;


        public static readonly DependencyProperty ValueProperty =
              DependencyProperty.RegisterAttached("Value", typeof(TimeSpan),
              typeof(TimeSpanTextBoxBehaviour),
              new UIPropertyMetadata(TimeSpan.FromSeconds(-1), OnValueChanged)); // used -1 to overcome equals

        public static TimeSpan GetValue(Control o)
        {
            return (TimeSpan)o.GetValue(ValueProperty);
        }

        public static void SetValue(Control o, TimeSpan value)
        {
            o.SetValue(ValueProperty, value);
        }

        /// <summary>
        /// Defaults to Frames; each change rebuilds the mask and re-renders the text through
        /// TimeFormatChanged.
        /// </summary>
        public static readonly DependencyProperty TimeFormatProperty =
               DependencyProperty.RegisterAttached("TimeFormat", typeof(TimerFormats),
               typeof(TimerFormats),
               new UIPropertyMetadata(TimerFormats.Frames, OnTimeFormatChanged));


        public static TimerFormats GetTimeFormat(Control o)
        {
            return (TimerFormats)o.GetValue(TimeFormatProperty);
        }

        public static void SetTimeFormat(Control o, TimerFormats TimeFormat)
        {
            o.SetValue(TimeFormatProperty, TimeFormat);
        }

        public static readonly DependencyProperty IsWheelDisabledProperty =
               DependencyProperty.RegisterAttached("IsWheelDisabled", typeof(bool),
               typeof(TimeSpanTextBoxBehaviour),
               new UIPropertyMetadata(false, OnIsWheelDisabledChanged));

        public static bool GetIsWheelDisabled(Control o)
        {
            return (bool)o.GetValue(IsWheelDisabledProperty);
        }

        public static void SetIsWheelDisabled(Control o, bool value)
        {
            o.SetValue(IsWheelDisabledProperty, value);
        }

        private static void OnTimeFormatChanged(DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs e)
        {
            TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.TimeFormatChanged((TimerFormats)e.NewValue);
        }

        /// <summary>
        /// True while the wheel may change the value; OnIsWheelDisabledChanged stores the negation
        /// of IsWheelDisabled.
        /// </summary>
        private bool isCanMouseWheel = true;

        private void IsWheelDisabledChanged(bool value)
        {
            isCanMouseWheel = value;
        }


        private static void OnIsWheelDisabledChanged(DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs e)
        {
            TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.IsWheelDisabledChanged(!(bool)e.NewValue);
        }


        /// <summary>
        /// Returns the behaviour attached to the control, creating and storing one on the first
        /// request, so later calls share one instance and its event handlers are hooked only once.
        /// The cast throws for anything that is not a TimeSpanEx.
        /// </summary>
        public static TimeSpanTextBoxBehaviour GetTimeTextBoxBehaviour(object textBox)
        {
            TimeSpanEx txtBox = (TimeSpanEx)textBox;
            TimeSpanTextBoxBehaviour behaviour = GetTimeTextBoxBehaviour(txtBox);
            if (behaviour == null)
            {
                behaviour = new TimeSpanTextBoxBehaviour(txtBox); // sets the attached behavior
                SetTimeTextBoxBehaviour(txtBox, behaviour);
            }
            return behaviour;
        }

        /// <summary>
        /// Value captured when an IsOperate session starts; TimeSpan.Zero stands for no snapshot.
        /// </summary>
        private TimeSpan initialTimeSpan = TimeSpan.Zero;

        /// <summary>
        /// Wires every input path to this instance, then builds the mask for the current TimeFormat
        /// and writes the formatted Value into the text.
        /// </summary>
        public TimeSpanTextBoxBehaviour(TimeSpanEx textBox)
        {
            _textBox = textBox;
            _formatString = DefaultMask;
            textBox.PreviewTextInput += OnTextInput;
            textBox.PreviewKeyDown += OnPreviewKeyDown;
            textBox.SelectionChanged += OnSelectionChanged;
            textBox.Spin += TextBox_Spin;
            textBox.MouseWheel += TextBox_MouseWheel;
            textBox.LostFocus += TextBox_LostFocus;
            // Routes pasting to OnPaste instead of the TextBox's own insertion.
            DataObject.AddPastingHandler(textBox, OnPaste);

            _timerFormat = GetTimeFormat(textBox);
            MaxTimeSpanChanged(_maxTimeSpan);
        }

        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            LostFocusOperate();
        }

        /// <summary>
        /// Ends an IsOperate session: copies Value into LastValue if it moved from the snapshot,
        /// then clears IsOperate and the snapshot. Outside a session it does nothing.
        /// </summary>
        private void LostFocusOperate()
        {
            if (GetIsOperate(_textBox))
            {
                if (initialTimeSpan != GetValue(_textBox))
                {
                    SetLastValue(_textBox, GetValue(_textBox));
                }
                SetIsOperate(_textBox, false);

                initialTimeSpan = TimeSpan.Zero;
            }
        }

        private void TextBox_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (isCanMouseWheel)
            {
                // Any positive delta steps up one unit and any other delta steps down, whatever
                // the wheel distance.
                ChangeValueDependingOnLocaton(e.Delta > 0 ? 1 : -1);
            }
        }

        private void TextBox_Spin(object sender, SpinEventArgs e)
        {
            ChangeValueDependingOnLocaton(e.Direction == SpinDirection.Increase ? 1 : -1);
        }

        /// <summary>
        /// One frame is 50 ms, the same rate TimeSpanParse and TimeSpanFormat use; for example 10
        /// gives 500 ms.
        /// </summary>
        public TimeSpan FrameDuration(double addValue)
        {
            return TimeSpan.FromMilliseconds(addValue * 50);
        }

        private void OnPaste(object sender, DataObjectPastingEventArgs e)
        {
            _isBusy = true;
            if (e.DataObject.GetDataPresent(DataFormats.Text))
            {
                try
                {
                    // Clipboard text is trimmed and parsed in the current format, then clamped
                    // into the min–max range before it is written to Value and the text.
                    TimeSpan newTimeSpan = TimeSpanParse(Convert.ToString(e.DataObject.GetData(DataFormats.Text)).Trim(),
                        _timerFormat == TimerFormats.Minutes, _timerFormat);
                    if (newTimeSpan > _maxTimeSpan) newTimeSpan = _maxTimeSpan;
                    if (newTimeSpan < _minTimeSpan) newTimeSpan = _minTimeSpan;
                    SetValue(_textBox, newTimeSpan);
                    _textBox.Text = TimeSpanFormat(newTimeSpan, _formatString);
                    _textBox.SelectionStart = 0;
                }
                catch
                {
                    // ignored
                }
            }
            // Cancelled on every path, parsed or not, so raw clipboard text is never inserted; a
            // parse failure leaves the box unchanged.
            e.CancelCommand();
            _isBusy = false;
        }

        private void OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space is swallowed so it cannot enter the masked text.
            if (e.Key == Key.Space) e.Handled = true;
            else if (e.Key == Key.Back)
            {
                // Backspace zeroes the digit left of the caret and leaves the caret on it: in
                // "00:12:34" with the caret at index 4, index 3 becomes 0, giving "00:02:34" with
                // the caret at 3.
                ReplaceDigit(_textBox.SelectionStart - 1, '0');
                e.Handled = true;
            }
            else if (e.Key == Key.Delete)
            {
                // Delete zeroes the digit under the caret and moves one place right: caret at 4 in
                // "00:12:34" gives "00:10:34" with the caret at 5.
                ReplaceDigit(_textBox.SelectionStart, '0', true);
                e.Handled = true;
            }
            else if (e.Key == Key.Right)
            {
                // Moves the caret one place right; OnSelectionChanged then steps over a separator
                // and reselects one character.
                if (_textBox.Text.Length > _textBox.SelectionStart - 1) _textBox.SelectionStart++;
                e.Handled = true;
            }
            else if (e.Key == Key.Left)
            {
                int result = _textBox.SelectionStart - 1;
                if (result < 0) return;
                // When the character left of the caret is ':' or '.', moves two places so the
                // caret lands on the digit before the separator; at index 0 the key is left
                // unhandled.
                _textBox.SelectionStart = ":.".Contains(_textBox.Text[result]) ? _textBox.SelectionStart - 2 : _textBox.SelectionStart - 1;
                e.Handled = true;
            }
            else if (e.Key == Key.Up)
            {
                // Up and Down step the unit under the caret, weighted by tens or hundreds in
                // ChangeValueDependingOnLocaton.
                ChangeValueDependingOnLocaton(1);
                e.Handled = true;
            }
            else if (e.Key == Key.Down)
            {
                ChangeValueDependingOnLocaton(-1);
                e.Handled = true;
            }
            else if (e.Key == Key.Return)
            {
                // Enter commits the IsOperate session the same way losing focus does; the key is
                // not marked handled.
                LostFocusOperate();
            }
        }


        /// <summary>
        /// Keeps the caret on a digit with exactly one character selected, which ReplaceDigit and
        /// the step logic rely on; a caret on a separator moves forward one place.
        /// </summary>
        private void OnSelectionChanged(object sender, RoutedEventArgs e)
        {
            if (_textBox.Text.Length > _textBox.SelectionStart)
            {
                if (":.".Contains(_textBox.Text[_textBox.SelectionStart])) _textBox.SelectionStart++;
                if (_textBox.SelectionLength != 1 && _textBox.SelectionStart < _textBox.Text.Length) _textBox.SelectionLength = 1;
            }
        }

        /// <summary>
        /// Only a typed digit changes anything, and e.Handled is always set, so the box never
        /// inserts text itself. A digit within _maxCharacterValues replaces the one under the
        /// caret; otherwise the difference from the current digit is applied as steps. With
        /// "00:30:00", the caret at 3 and '7' typed: 7 exceeds '5', the text before index 2 is
        /// "00", so the value steps by 7 − 3 = 4 tens of minutes to "01:10:00".
        /// </summary>
        private void OnTextInput(object sender, TextCompositionEventArgs e)
        {
            // only accepts numeric inputs
            if (char.IsDigit(e.Text[0]))
                // Check input value against max value for selected character
                if (e.Text.Any(c => TestCaretAtEnd(c, _textBox.SelectionStart)))
                    ReplaceDigit(_textBox.SelectionStart, e.Text[0], true);
                // if all digits are 0 and lower blocks have been modified by pressing up/down and attempting to enter the same value of digit replace all the lower digits with 0
                else if (_textBox.Text.Substring(0, _textBox.SelectionStart - 1).Replace(':', '0').All(i => i == '0'))
                    ChangeValueDependingOnLocaton(e.Text[0] - _textBox.Text[_textBox.SelectionStart]);
            e.Handled = true;
        }

        private bool TestCaretAtEnd(char value, int position)
        {
            // True when the digit may replace the one at position: at index 0, at or past the end,
            // or when it is not above that index's limit. With a 23:59:59 maximum the limits are
            // "29:59:59.999", so '7' at index 3 fails because it exceeds '5'.
            return !(position < _textBox.Text.Length && value > _maxCharacterValues[position]) || position == 0;
        }

        /// <summary>
        /// Writes one digit into the text, clamps it, and stores the parsed result in Value. With
        /// normal set (typing, Delete) the caret ends at position + 1, which is past a replaced
        /// digit or on the digit just after a separator. Without it (Backspace) a separator at
        /// position shifts the replacement to the digit before it, and the caret stays on the
        /// replaced digit.
        /// </summary>
        private void ReplaceDigit(int position, char digit, bool normal = false)
        {
            // Positions outside the text, such as Backspace at index 0 giving -1, change nothing.
            if (position >= _textBox.Text.Length || position < 0) return;
            _isBusy = true;
            string prefix, postfix;
            if (!":.".Contains(_textBox.Text[position]))
            {
                prefix = _textBox.Text.Substring(0, position);
                postfix = _textBox.Text.Substring(position + 1);
            }
            else if (normal)
            {
                prefix = _textBox.Text.Substring(0, position + 1);
                postfix = _textBox.Text.Substring(position + 2);
            }
            else
            {
                prefix = _textBox.Text.Substring(0, position - 1);
                postfix = _textBox.Text.Substring(position);
                position--;
            }
            prefix += digit.ToString() + postfix;
            TimeSpan newTimeSpan = TimeSpanParse(prefix, _timerFormat == TimerFormats.Minutes, _timerFormat);
            // An out-of-range result is replaced by the formatted bound, so the typed digit is
            // discarded rather than partly kept.
            if (newTimeSpan > _maxTimeSpan) prefix = TimeSpanFormat(_maxTimeSpan, _formatString);
            if (newTimeSpan < _minTimeSpan) prefix = TimeSpanFormat(_minTimeSpan, _formatString);
            _textBox.Text = prefix;
            // Value is parsed again from the final text, so it matches what is displayed,
            // including a clamped bound.
            SetValue(_textBox, TimeSpanParse(prefix, _timerFormat == TimerFormats.Minutes, _timerFormat));
            _textBox.SelectionStart = normal ? position + 1 : position;
            _isBusy = false;
        }

        /// <summary>
        /// Adds amount steps of the unit under the caret, weighted by the digit's place within its
        /// field, clamps the result to the min–max range, and rewrites Value and the text. Arrows,
        /// wheel, spin buttons and out-of-limit typing all use it.
        /// </summary>
        private void ChangeValueDependingOnLocaton(int amount)
        {
            int selectionStart = _textBox.SelectionStart;
            // An unfocused box whose default selection point is End steps its last digit, the
            // finest unit.
            if (!_textBox.IsFocused && _textBox.DefultSelectionPoint == SelectionPoint.End && _textBox.Text.Length > 0)
            {
                selectionStart = _textBox.Text.Length - 1;
            }
            // A caret after the last character is moved onto it so the mask index points at a
            // digit.
            if (selectionStart == _textBox.Text.Length)
            {
                selectionStart--;
            }
            // The weight depends on how many identical letters follow: in "hh:mm:ss.ff  " index 0
            // sees 'h','h',':' and gets 10, while index 1 sees 'h',':' and gets 1. A letter
            // followed by two equal letters, as at the first digit of "fff", gets 100. A separator
            // matches no case below and leaves the value unchanged.
            int multi = (_formatString[selectionStart] != _formatString[selectionStart + 1] ? 1 : _formatString[selectionStart] != _formatString[selectionStart + 2] ? 10 : 100) * amount;
            TimeSpan newTimeSpan = TimeSpanParse(_textBox.Text, _timerFormat == TimerFormats.Minutes, _timerFormat);
            switch (_formatString[selectionStart])
            {
                case 'm':
                    newTimeSpan = newTimeSpan.Add(TimeSpan.FromMinutes(multi));
                    break;
                case 'h':
                    newTimeSpan = newTimeSpan.Add(TimeSpan.FromHours(multi));
                    break;
                case 's':
                    newTimeSpan = newTimeSpan.Add(TimeSpan.FromSeconds(multi));
                    break;
                case 'f':
                    // Fraction steps scale by _millisecondAdjustment: in Seconds1000Ths the first
                    // 'f' of "fff" gives 100 × 1 = 100 ms.
                    newTimeSpan = newTimeSpan.Add(TimeSpan.FromMilliseconds(multi * _millisecondAdjustment));
                    break;
                case 'e':
                    // Frame digits step in 50 ms frames: the first 'e' gives 10 frames, which is
                    // 500 ms.
                    newTimeSpan = newTimeSpan.Add(FrameDuration(multi));
                    break;
                case 'g':
                    break;
            }

            // Clamping happens after the step, so stepping past either bound pins the value to
            // that bound.
            if (newTimeSpan > _maxTimeSpan) newTimeSpan = _maxTimeSpan;
            if (newTimeSpan < _minTimeSpan) newTimeSpan = _minTimeSpan;
            SetValue(_textBox, newTimeSpan);
            _textBox.Text = TimeSpanFormat(newTimeSpan, _formatString);
            _textBox.SelectionStart = selectionStart;
        }

        /// <summary>
        /// Stores the new format and rebuilds the mask, digit limits and text with the current
        /// maximum.
        /// </summary>
        private void TimeFormatChanged(TimerFormats timerFormat)
        {
            _timerFormat = timerFormat;
            MaxTimeSpanChanged(_maxTimeSpan);
        }

        /// <summary>
        /// Besides storing the maximum, rebuilds all formatting state: it recomputes _formatString,
        /// _maxCharacterValues and _millisecondAdjustment from TimeFormat and re-renders Value into
        /// the text. Changes to Value, TimeFormat and the behaviour attachment are all routed
        /// through here.
        /// </summary>
        private void MaxTimeSpanChanged(TimeSpan timeSpan)
        {
            _maxTimeSpan = timeSpan;
            _isBusy = true;
            _formatString = "hh:mm:ss";
            // Only the first digit of the maximum's hours is used, so 23:59:59 gives
            // "29:59:59.999". Index 0 is never checked, because TestCaretAtEnd always accepts
            // position 0.
            _maxCharacterValues = timeSpan.Hours.ToString().Substring(0, 1) + "9:59:59.999";
            switch (GetTimeFormat(_textBox))
            {
                case TimerFormats.Seconds10Ths:
                    _formatString += ".f   ";
                    _millisecondAdjustment = 100.0; // because upto 'f' as default then we need 100 as an adjustment to add 0.1s => 100 ms
                    break;
                case TimerFormats.Seconds100Ths:
                    _formatString += ".ff  ";
                    _millisecondAdjustment = 10.0;
                    break;
                case TimerFormats.Seconds1000Ths:
                    _formatString += ".fff ";
                    _millisecondAdjustment = 1.0;
                    break;
                case TimerFormats.Minutes:
                    // Drops ":ss" to leave "hh:mm "; TimeSpanParse appends ":00" in this mode, so
                    // the text still parses as hours and minutes.
                    _formatString = _formatString.Substring(0, _formatString.Length - 3) + " ";
                    break;
                case TimerFormats.Frames:
                    _formatString += ".ee ";
                    _millisecondAdjustment = 1.0;
                    break;
                default:
                    _formatString += "    ";
                    break;
            }
            TimeSpan current = GetValue(_textBox);
            _textBox.Text = TimeSpanFormat(current, _formatString);
            _isBusy = false;
        }


        /// <summary>
        /// Holds each control's behaviour instance; storing it the first time runs
        /// OnTimeTextBoxBehaviourChanged, which renders the text once more.
        /// </summary>
        private static readonly DependencyProperty TimeTextBoxBehaviourProperty =
            DependencyProperty.RegisterAttached("TimeTextBoxBehaviour", typeof(TimeSpanTextBoxBehaviour),
                typeof(TimeSpanTextBoxBehaviour),
                new UIPropertyMetadata(null, OnTimeTextBoxBehaviourChanged));

        /// <summary>
        /// Any change of Value, whether from an edit here or from a binding, re-renders the text in
        /// the current mask.
        /// </summary>
        private static void OnValueChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            // max time span changed causes the text to update.
            var behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.MaxTimeSpanChanged(behaviour._maxTimeSpan); // used to update the text in the text formatter

        }


        private static void OnTimeTextBoxBehaviourChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            // max time span changed causes the text to update.
            var behaviour = GetTimeTextBoxBehaviour(dependencyObject);
            behaviour.MaxTimeSpanChanged(behaviour._maxTimeSpan); // used to update the text in the text formatter

        }


        private static TimeSpanTextBoxBehaviour GetTimeTextBoxBehaviour(TextBox o)
        {
            return (TimeSpanTextBoxBehaviour)o.GetValue(TimeTextBoxBehaviourProperty);
        }

        private static void SetTimeTextBoxBehaviour(TimeSpanEx o, TimeSpanTextBoxBehaviour value)
        {
            o.SetValue(TimeTextBoxBehaviourProperty, value);
        }

        /// <summary>
        /// Fills each run of unit letters in the mask with digits and trims the padding. For
        /// 1:02:03.456 and "hh:mm:ss.ff  " it yields "01:02:03.45"; fraction digits are cut, not
        /// rounded.
        /// </summary>
        private static string TimeSpanFormat(TimeSpan timeSpan, string formatString)
        {
            string hours = Math.Floor(timeSpan.TotalHours).ToString("000");
            string mins = timeSpan.Minutes.ToString("00");
            string sec = timeSpan.Seconds.ToString("00");
            string ms = timeSpan.Milliseconds.ToString("000");
            // Frames are the milliseconds counted in 50 ms units: 450 ms gives "09".
            string frames = ((timeSpan.Milliseconds) * 1.0 / 50).ToString("00");

            string result = formatString;
            if (formatString.Contains("hhh")) result = result.Replace("hhh", hours);
            // hh takes the last two digits of the three-digit total hours, which include whole
            // days.
            if (formatString.Contains("hh")) result = result.Replace("hh", hours.Substring(1));
            else if (formatString.Contains("h")) result = result.Replace('h', hours[2]);
            if (formatString.Contains("mm")) result = result.Replace("mm", mins);
            else if (formatString.Contains("m")) result = result.Replace("m", mins.Substring(1));
            if (formatString.Contains("ss")) result = result.Replace("ss", sec);
            else if (formatString.Contains("s")) result = result.Replace("s", sec.Substring(1));
            if (formatString.Contains("fff")) result = result.Replace("fff", ms);
            else if (formatString.Contains("ff")) result = result.Replace("ff", ms.Substring(0, 2));
            else if (formatString.Contains("f")) result = result.Replace("f", ms.Substring(0, 1));
            else if (formatString.Contains("ee")) result = result.Replace("ee", frames);
            return result.Trim();
        }

        /// <summary>
        /// Reverse of TimeSpanFormat: the last colon field is seconds with an optional fraction,
        /// and the two fields before it are minutes and hours. Any parse failure surfaces as an
        /// InvalidCastException carrying the input, which OnPaste catches.
        /// </summary>
        private static TimeSpan TimeSpanParse(string value, bool minutesFormat, TimerFormats timerFormats = TimerFormats.Frames)
        {
            // In Minutes mode "hh:mm" becomes "hh:mm:00", so the last field is still seconds.
            if (minutesFormat) value += ":00";
            try
            {
                int hours = 0;
                int mins = 0;
                string[] parts = value.Split(':');
                double seconds = Double.Parse(parts.Last(), CultureInfo.InvariantCulture);
                double secondsNotFractioned = Math.Floor(seconds);
                // The fraction is read as thousandths, so "03.45" gives 450 ms. In Frames it is
                // read as two frame digits of 50 ms each, so ".09" gives 0.09 × 5000 = 450 ms.
                int milliseconds = Convert.ToInt32((seconds - secondsNotFractioned) * 1000);
                if (timerFormats == TimerFormats.Frames)
                {
                    milliseconds = Convert.ToInt32((seconds - secondsNotFractioned) * 100 * 50);
                }
                // Fields are taken from the right, so "12:34" parses as 12 minutes and 34 seconds.
                if (parts.Length > 1) mins = int.Parse(parts[parts.Length - 2]);
                if (parts.Length > 2) hours = int.Parse(parts[parts.Length - 3]);
                return new TimeSpan(0, hours, mins, (int)secondsNotFractioned, milliseconds);
            }
            catch
            {
                throw new System.InvalidCastException("The value '" + value + "' cannot be converted to a TimeSpan");
            }
        }
    }
}
