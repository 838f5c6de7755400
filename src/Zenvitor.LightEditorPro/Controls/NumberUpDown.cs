/*
 * A text box for numeric entry whose template may supply increment and decrement buttons; these
 * are looked up by part name and re-hooked each time a template is applied. Pressing Return moves
 * focus to a configured next control and selects its text when that control is a text box. When
 * value checking is on, each change to Text is inspected in OnPropertyChanged. A bad entry is
 * replaced by a corrected string, and that assignment re-enters the same check with the corrected
 * value. Maximum, Minimum and SmallChange share one validation callback that rejects negative
 * values.
 */
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows;

namespace Zenvitor.LightEditorPro.Controls
{
    [TemplatePart(Name = PART_IncrementButton, Type = typeof(Button))]
    [TemplatePart(Name = PART_DecrementButton, Type = typeof(Button))]
    public class NumberUpDown : TextBox
    {
        public const string PART_IncrementButton = "PART_IncrementButton";
        public const string PART_DecrementButton = "PART_DecrementButton";

        /// <summary>
        /// Buttons found by the last OnApplyTemplate, kept so their handlers can be detached before
        /// a new template's parts are fetched; null when the template has no such part.
        /// </summary>
        private Button incrementButton;
        private Button decrementButton;

        public static readonly DependencyProperty NextControlProperty;
        public static readonly DependencyProperty IsOpeateEnableProperty;
        public static readonly DependencyProperty IsCheckValueProperty;
        public static readonly DependencyProperty NumberTypeProperty;
        public static readonly DependencyProperty MaximumProperty;
        public static readonly DependencyProperty MinimumProperty;
        public static readonly DependencyProperty SmallChangeProperty;
        public static readonly DependencyProperty DescriptionTextProperty;

        static NumberUpDown()
        {
            // Changing this property invalidates the parent's measure and forces a re-render, as
            // do the two boolean properties below.
            NextControlProperty = DependencyProperty.Register("NextControl",
                typeof(Control),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsParentMeasure |
                    FrameworkPropertyMetadataOptions.AffectsRender));

            IsOpeateEnableProperty = DependencyProperty.Register("IsOpeateEnable",
                typeof(bool),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.AffectsParentMeasure |
                    FrameworkPropertyMetadataOptions.AffectsRender));
            IsCheckValueProperty = DependencyProperty.Register("IsCheckValue",
                typeof(bool),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsParentMeasure |
                    FrameworkPropertyMetadataOptions.AffectsRender));
            NumberTypeProperty = DependencyProperty.Register("NumberType",
                typeof(int),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(0));
            // The last argument is a validate callback. WPF throws an ArgumentException when a
            // value fails it, so a negative Maximum, Minimum or SmallChange is never stored.
            MaximumProperty = DependencyProperty.Register("Maximum",
                typeof(double),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(0.0), IsValidReading);
            MinimumProperty = DependencyProperty.Register("Minimum",
                typeof(double),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(0.0), IsValidReading);
            SmallChangeProperty = DependencyProperty.Register("SmallChange",
                typeof(double),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata(1.0), IsValidReading);

            DescriptionTextProperty = DependencyProperty.Register("DescriptionText",
                typeof(string),
                typeof(NumberUpDown),
                new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.None));

            // Points the default style lookup at this type, so the theme style keyed by
            // NumberUpDown supplies the template that holds the button parts.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(NumberUpDown),
                new FrameworkPropertyMetadata(typeof(NumberUpDown)));
        }

        public NumberUpDown()
        {
            KeyDown += NumberUpDown_KeyDown;
        }

        private void NumberUpDown_KeyDown(object sender, KeyEventArgs e)
        {
            // Only Return is acted on. With no NextControl set, the key press is left alone and
            // focus stays here.
            if (e.Key == Key.Return)
            {
                if (NextControl != null)
                {
                    NextControl.Focus();

                    // SelectAll after Focus lets typing overwrite the next field's current text.
                    if (NextControl is TextBox)
                    {
                        (NextControl as TextBox).SelectAll();
                    }
                }
            }
        }

        /// <summary>
        /// 下一个焦点控件
        /// </summary>
        public Control NextControl
        {
            get { return (Control)GetValue(NextControlProperty); }
            set { SetValue(NextControlProperty, value); }
        }

        /// <summary>
        /// 是否允许上下按钮
        /// </summary>
        public bool IsOpeateEnable
        {
            get { return (bool)GetValue(IsOpeateEnableProperty); }
            set { SetValue(IsOpeateEnableProperty, value); }
        }

        /// <summary>
        /// 是否检查值
        /// </summary>
        public bool IsCheckValue
        {
            get { return (bool)GetValue(IsCheckValueProperty); }
            set { SetValue(IsCheckValueProperty, value); }
        }

        /// <summary>
        /// 数字类型(0：任意数，1：正整数，2：非负整数，3：负整数，4：非正整数)
        /// </summary>
        public int NumberType
        {
            get { return (int)GetValue(NumberTypeProperty); }
            set { SetValue(NumberTypeProperty, value); }
        }

        /// <summary>
        /// 数组的最大值
        /// </summary>
        public double Maximum
        {
            get { return (double)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }

        /// <summary>
        /// 数组最小值
        /// </summary>
        public double Minimum
        {
            get { return (double)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        /// <summary>
        /// 每次上下加的数量
        /// </summary>
        public double SmallChange
        {
            get { return (double)GetValue(SmallChangeProperty); }
            set { SetValue(SmallChangeProperty, value); }
        }

        /// <summary>
        /// 提示文本
        /// </summary>
        public string DescriptionText
        {
            get { return (string)GetValue(DescriptionTextProperty); }
            set { SetValue(DescriptionTextProperty, value); }
        }

        private static bool IsValidReading(object value)
        {
            var reading = System.Convert.ToDouble(value);
            return reading >= 0d;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // Detach from the previous template's button before the reference is replaced;
            // otherwise a re-applied template would leave the old button still wired to this
            // control.
            if (incrementButton != null)
            {
                incrementButton.PreviewMouseLeftButtonDown -= IncrementButton_MouseLeftButtonDown;
            }
            incrementButton = GetTemplateChild(PART_IncrementButton) as Button;

            if (incrementButton != null)
            {
                incrementButton.PreviewMouseLeftButtonDown += IncrementButton_MouseLeftButtonDown;
            }

            if (decrementButton != null)
            {
                decrementButton.PreviewMouseLeftButtonDown -= DecrementButton_MouseLeftButtonDown;
            }
            decrementButton = GetTemplateChild(PART_DecrementButton) as Button;
            if (decrementButton != null)
            {
                decrementButton.PreviewMouseLeftButtonDown += DecrementButton_MouseLeftButtonDown;
            }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // The property is matched by its name, so the check applies to TextBox.Text; nothing
            // is corrected while IsCheckValue is false.
            if (IsCheckValue && e.Property.Name == "Text")
            {
                // Clearing the box, or leaving only whitespace, puts Minimum back and moves the
                // caret after it so typing continues at the end.
                if (string.IsNullOrWhiteSpace(e.NewValue.ToString()))
                {
                    Text = Minimum.ToString();
                    CaretIndex = Text.Length;
                }
                else
                {
                    // A string counts as valid only when every character is a decimal digit, so
                    // '42' survives while '-3', '1.5' or '4a' become the empty string here; the
                    // previous text is judged the same way.
                    var newValue = (!string.IsNullOrWhiteSpace(e.NewValue.ToString()) &&
                        !(from o in e.NewValue.ToString() where !char.IsDigit(o) select o).Any()) ?
                        e.NewValue.ToString() : "";
                    var oldValue = (!string.IsNullOrWhiteSpace(e.OldValue.ToString()) &&
                        !(from o in e.OldValue.ToString() where !char.IsDigit(o) select o).Any()) ?
                        e.OldValue.ToString() : "";
                    // When neither the new nor the previous text is all digits, fall back to
                    // Minimum. When only the new text is bad, the previous digits are restored:
                    // typing 'x' after '12' gives '12' again.
                    if (newValue == "" && oldValue == "")
                    {
                        Text = Minimum.ToString();
                    }
                    else if (newValue == "")
                    {
                        Text = oldValue;
                    }
                    else
                    {
                        // Clamp into Minimum..Maximum. With Maximum 100, entering '250' sets Text
                        // to '100', and that assignment runs this method again with '100', which
                        // passes unchanged.
                        if (System.Convert.ToDouble(e.NewValue) > Maximum)
                        {
                            Text = System.Convert.ToDouble(Maximum).ToString();
                        }
                        if (System.Convert.ToDouble(e.NewValue) < Minimum)
                        {
                            Text = System.Convert.ToDouble(Minimum).ToString();
                        }
                        // Normalizes the digits through double formatting, so an in-range '007'
                        // becomes '7'.
                        if (System.Convert.ToDouble(e.NewValue).ToString() != e.NewValue.ToString())
                        {
                            Text = System.Convert.ToDouble(e.NewValue).ToString();
                        }
                    }
                }
            }
        }

        private void DecrementButton_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void IncrementButton_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }
    }
}
