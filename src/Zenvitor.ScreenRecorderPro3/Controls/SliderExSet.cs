/*
 * Extends the WPF Slider with two extra thumbs that drag SelectionStart and SelectionEnd in whole
 * units, and tracks whether the user is pressing the value thumb. OnApplyTemplate looks up the
 * template parts and wires their drag and capture handlers. The mouse overrides, and a MouseMove
 * handler attached only while IsMoveToPointEnabled is true, record clicks in the slider. That
 * click state and the thumb's mouse capture are combined into IsPressedOnThumb, whose changes
 * raise IsPressedOnThumbChanged. OnValueChanged and the drag handlers both set the visibility of
 * the thumb in PART_Track_Thumb, so the order of setting Value and changing visibility matters.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>
    /// Besides the four parts declared here, OnApplyTemplate also requires PART_Track and
    /// PART_Track_Thumb and throws without them.
    /// </summary>
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    [TemplatePart(Name = "PART_HostSelectionRangeThumb", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumb", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbLower", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbHigher", Type = typeof(Thumb))]
    internal class SliderExSet : Slider
    {
        [Obfuscation(Exclude = false, Feature = "-rename")]
        public static readonly DependencyProperty IsSizeChangeProperty = DependencyProperty.Register("IsSizeChange", typeof(bool), typeof(SliderExSet), new PropertyMetadata(false));

        /// <summary>
        /// The change callback fires only when the effective value actually changes, so assigning
        /// the same value again does not raise IsPressedOnThumbChanged.
        /// </summary>
        public static readonly DependencyProperty IsPressedOnThumbProperty =
            DependencyProperty.Register("IsPressedOnThumb", typeof(bool), typeof(SliderExSet), new PropertyMetadata(false, PropertyChangedCallback));

        public static readonly DependencyProperty AlwaysShowThumbProperty =
            DependencyProperty.Register("AlwaysShowThumb", typeof(bool), typeof(SliderExSet), new PropertyMetadata(false));
        /// <summary>
        /// When true, dragging the lower selection thumb also sets Value to the new SelectionStart
        /// and hides the edit thumb; the next property does the same for the upper thumb and
        /// SelectionEnd.
        /// </summary>
        public static readonly DependencyProperty ChangeValueToSelectionStartProperty =
            DependencyProperty.Register("ChangeValueToSelectionStart", typeof(bool), typeof(SliderExSet), new PropertyMetadata(false));
        public static readonly DependencyProperty ChangeValueToSelectionEndProperty =
            DependencyProperty.Register("ChangeValueToSelectionEnd", typeof(bool), typeof(SliderExSet), new PropertyMetadata(false));

        static SliderExSet()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SliderExSet), new FrameworkPropertyMetadata(typeof(SliderExSet)));
            // Keeps the base default value but adds a callback, so that every change of
            // IsMoveToPointEnabled attaches or detaches the MouseMove handler.
            IsMoveToPointEnabledProperty.OverrideMetadata(typeof(SliderExSet),
                new FrameworkPropertyMetadata(IsMoveToPointEnabledProperty.DefaultMetadata.DefaultValue,
                    OnIsMoveToPointEnabledPropertyChanged));

        }
        /// <summary>
        /// Relays changes of IsPressedOnThumb to the plain IsPressedOnThumbChanged event, which
        /// receives no arguments.
        /// </summary>
        private static void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var ee = d as SliderExSet;
            if (ee != null && e.Property.Name == "IsPressedOnThumb")
            {
                ee.IsPressedOnThumbChanged?.Invoke();
            }

        }
        public event EventHandler DragSelectionStartStarted;
        public event EventHandler DragSelectionEndStarted;
        public event Action IsPressedOnThumbChanged;
        public bool IsSizeChange
        {
            get { return (bool)GetValue(IsSizeChangeProperty); }
            set { SetValue(IsSizeChangeProperty, value); }
        }
        public bool IsPressedOnThumb
        {
            get { return (bool)GetValue(IsPressedOnThumbProperty); }
            set { SetValue(IsPressedOnThumbProperty, value); }
        }
        public bool AlwaysShowThumb
        {
            get { return (bool)GetValue(AlwaysShowThumbProperty); }
            set { SetValue(AlwaysShowThumbProperty, value); }
        }
        public bool ChangeValueToSelectionStart
        {
            get { return (bool)GetValue(ChangeValueToSelectionStartProperty); }
            set { SetValue(ChangeValueToSelectionStartProperty, value); }
        }
        public bool ChangeValueToSelectionEnd
        {
            get { return (bool)GetValue(ChangeValueToSelectionEndProperty); }
            set { SetValue(ChangeValueToSelectionEndProperty, value); }
        }

        public Thickness Offset = new Thickness(11, 1, 0, 0);
        /// <summary>
        /// Acts on the thumb of PART_Track, not on the edit thumb in PART_Track_Thumb that the drag
        /// handlers and OnValueChanged show and hide.
        /// </summary>
        public void ShowThumb()
        {
            Thumb ss = (GetTemplateChild("PART_Track") as Track)?.Thumb;
            if (ss != null) ss.Visibility = Visibility.Visible;
        }
        /// <summary>
        /// The three flags together give IsPressedOnThumb: it is true while either a click in the
        /// slider (_clickedInThumb) or the thumb's mouse capture (_captureInThumb) is active.
        /// </summary>
        private bool _captureInThumb;
        private volatile bool _clickedInSlider;
        private volatile bool _clickedInThumb;
        private FrameworkElement _hostSelectionRangeThumb;

        private static void OnIsMoveToPointEnabledPropertyChanged(DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            ((SliderExSet)d).HandleIsMoveToPointEnabled(((bool?)e.NewValue).GetValueOrDefault());
        }

        /// <summary>
        /// The callback runs only on a real value change, so the handler is never subscribed twice
        /// by repeated assignments of true.
        /// </summary>
        private void HandleIsMoveToPointEnabled(bool value)
        {
            if (value)
            {
                MouseMove += OnMouseMove;
            }
            else
            {
                MouseMove -= OnMouseMove;
            }
        }

        private void OnMouseMove(object sender, MouseEventArgs args)
        {
            // _clickedInSlider is set by the preview button-down override and cleared on
            // button-up, so only drags that began inside the slider are replayed.
            if (args.LeftButton == MouseButtonState.Pressed && _clickedInSlider)
            {
                var thumb = (GetTemplateChild("PART_Track") as Track)?.Thumb;
                // Replays the press on the track thumb while the button is held after a click on
                // the slider, so the thumb keeps following the pointer.
                thumb?.RaiseEvent(new MouseButtonEventArgs(args.MouseDevice, args.Timestamp, MouseButton.Left)
                {
                    RoutedEvent = MouseLeftButtonDownEvent,
                    Source = args.OriginalSource
                });
                thumb?.RaiseEvent(new MouseButtonEventArgs(args.MouseDevice, args.Timestamp, MouseButton.Left)
                {
                    RoutedEvent = Mouse.MouseDownEvent,
                    Source = args.OriginalSource
                });
            }
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            Track track = GetTemplateChild("PART_Track") as Track;
            // The template must supply both PART_Track and PART_Track_Thumb, or applying it
            // throws.
            if (track == null)
                throw new ArgumentNullException("PART_Track");

            Thumb thumb = track?.Thumb;
            Track trackThumb = GetTemplateChild("PART_Track_Thumb") as Track;
            if (trackThumb == null)
                throw new ArgumentNullException("PART_Track_Thumb");

            Thumb editThumb = trackThumb?.Thumb;
            // If PART_Track has no Thumb, capture is not tracked and IsPressedOnThumb reflects
            // only clicks.
            if (thumb != null)
            {
                var descriptor = DependencyPropertyDescriptor.FromProperty(IsMouseCaptureWithinProperty, typeof(Thumb));
                // Follows the thumb's mouse capture so that IsPressedOnThumb also covers drags
                // that WPF handles through capture.
                descriptor?.AddValueChanged(thumb, (o, e) =>
                {
                    var s = o as Thumb;
                    if (s != null)
                    {
                        _captureInThumb = s.IsMouseCaptureWithin;
                        IsPressedOnThumb = _clickedInThumb || _captureInThumb;
                    }
                });
            }

            // Kept as a field because OnPreviewMouseLeftButtonDown uses it to tell presses inside
            // the selection-range host apart from other presses.
            _hostSelectionRangeThumb = GetTemplateChild("PART_HostSelectionRangeThumb") as FrameworkElement;

            Thumb selectionStart = GetTemplateChild("PART_SelectionRangeThumbLower") as Thumb;
            // The upper selection thumb is looked up and wired only inside this block, so it gets
            // no handlers when the lower thumb is missing.
            if (selectionStart != null)
            {
                selectionStart.DragStarted += (sender, e)
                    => DragSelectionStartStarted?.Invoke(this, EventArgs.Empty);
                selectionStart.DragDelta += (sender, e) =>
                {
                    if (!IsSelectionRangeEnabled)
                        return;
                    var change = new Vector(e.HorizontalChange, e.VerticalChange);
                    // The upper bound stays one unit below SelectionEnd and Maximum, but never
                    // below Minimum + 1. Example: Minimum 0, Maximum 100, SelectionEnd 40 gives
                    // max 39.
                    double diff = Maximum - Minimum, min = Minimum, max = Math.Max(Minimum + 1, Math.Min(SelectionEnd, Maximum) - 1), old = SelectionStart;
                    double valueChange;
                    // Converts the pixel change into value units in proportion to the track
                    // length. Example: range 0 to 100, track 200 pixels wide, a change of 10
                    // pixels gives 100 * 10 / 200 = 5, so a start of 20 becomes 25.
                    if (Orientation == Orientation.Horizontal)
                        valueChange = diff * change.X / track.ActualWidth;
                    else
                        valueChange = diff * change.Y / track.ActualHeight;
                    // The cast to long truncates toward zero, so sub-unit drag steps are lost and
                    // the start snaps to whole values.
                    SelectionStart = EnsureRange((long)(old + valueChange), min, max);
                    // Value is set before the edit thumb is hidden, because setting Value runs
                    // OnValueChanged, which can make that thumb visible again.
                    if (ChangeValueToSelectionStart)
                    {
                        Value = SelectionStart;
                        if (editThumb != null) editThumb.Visibility = Visibility.Hidden;
                    }
                };
                // The lower bound computed below keeps SelectionEnd above SelectionStart, so the
                // two handles cannot cross.
                Thumb selectionEnd = GetTemplateChild("PART_SelectionRangeThumbHigher") as Thumb;
                if (selectionEnd != null)
                {
                    selectionEnd.DragStarted += (sender, e) =>
                        DragSelectionEndStarted?.Invoke(this, EventArgs.Empty);
                    selectionEnd.DragDelta += (sender, e) =>
                    {
                        if (!IsSelectionRangeEnabled)
                            return;
                        var change = new Vector(e.HorizontalChange, e.VerticalChange);
                        // The lower bound stays one unit above SelectionStart and Minimum, but is
                        // capped at Maximum - 1. Example: Minimum 0, Maximum 100, SelectionStart
                        // 30 gives min 31.
                        double diff = Maximum - Minimum, min = Math.Min(Math.Max(SelectionStart, Minimum) + 1, Maximum - 1), max = Maximum, old = SelectionEnd;
                        double valueChange;
                        if (Orientation == Orientation.Horizontal)
                            valueChange = diff * change.X / track.ActualWidth;
                        else
                            valueChange = diff * change.Y / track.ActualHeight;
                        // The cast to long truncates toward zero, so the end always lands on whole
                        // values.
                        SelectionEnd = EnsureRange((long)(old + valueChange), min, max);
                        // As with the start thumb, the thumb is hidden after Value is set so that
                        // OnValueChanged does not leave it visible.
                        if (ChangeValueToSelectionEnd)
                        {
                            Value = SelectionEnd;
                            if (editThumb != null) editThumb.Visibility = Visibility.Hidden;
                        }
                    };
                }
            }
        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // When move-to-point is off, the press is not passed to the base and no click state is
            // recorded.
            if (!IsMoveToPointEnabled)
            {
                return;
            }
            // A press on an Image inside the selection-range host is passed to the base with
            // move-to-point off, so Value does not jump. The finally block restores the setting
            // even if the base throws.
            if (e.OriginalSource is DependencyObject && (_hostSelectionRangeThumb?.IsAncestorOf(e.OriginalSource as DependencyObject) ?? false))
            {
                if (e.OriginalSource is System.Windows.Controls.Image)
                {
                    try
                    {
                        // Each assignment here runs OnIsMoveToPointEnabledPropertyChanged, so the
                        // MouseMove handler is detached for the base call and attached again in
                        // the finally block.
                        IsMoveToPointEnabled = false;
                        base.OnPreviewMouseLeftButtonDown(e);
                    }
                    finally
                    {
                        IsMoveToPointEnabled = true;
                    }

                    return;
                }
            }

            // Other presses count as a press on the thumb until button-up or until thumb capture
            // ends.
            _clickedInSlider = true;
            // Checking the flag first avoids a second assignment to IsPressedOnThumb while a press
            // is already recorded.
            if (!_clickedInThumb)
            {
                _clickedInThumb = true;
                IsPressedOnThumb = _clickedInThumb || _captureInThumb;
            }
            base.OnPreviewMouseLeftButtonDown(e);
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // Click state is cleared only while move-to-point is on, which matches the only case
            // in which button-down records it; the base call runs either way.
            if (IsMoveToPointEnabled)
            {
                _clickedInSlider = false;
                if (_clickedInThumb)
                {
                    _clickedInThumb = false;
                    IsPressedOnThumb = _clickedInThumb || _captureInThumb;
                }
            }
            base.OnPreviewMouseLeftButtonUp(e);
        }

        protected override void OnValueChanged(double oldValue, double newValue)
        {
            base.OnValueChanged(oldValue, newValue);
            // A value change from a click on the slider, while the thumb is not pressed, leaves
            // the edit thumb hidden. This class has no playing-range update.
            if (!IsPressedOnThumb)
            {
                if (_clickedInSlider)
                {
                    return;
                }
            }

            // Reached when the thumb is pressed, or when the change did not come from a click in
            // the slider, such as a change made in code or by a selection drag; in those cases the
            // edit thumb is made visible.
            var trackThumb = GetTemplateChild("PART_Track_Thumb") as Track;
            if (trackThumb == null)
                return;

            Thumb editThumb = trackThumb?.Thumb;
            if (editThumb != null)
            {
                editThumb.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Clamps value into [min, max]. If min is greater than max, a value below min returns min.
        /// </summary>
        private static double EnsureRange(double value, double min, double max)
        {
            if (value < min)
            {
                return min;
            }
            // Checks run in this order, so when min is greater than max, any value not below min
            // returns max. Example: min 5, max 3 gives 5 for value 4 and 3 for value 6.
            if (value > max)
            {
                return max;
            }
            return value;
        }
    }
}
