/*
 * Extends the WPF slider with a draggable selection range and tracks whether the pointer is
 * pressed on the value thumb. The lower and higher range thumbs turn drag pixels into value units
 * to move SelectionStart and SelectionEnd, and can pull Value along with them. When
 * IsMoveToPointEnabled is on, a left press sets click flags, and mouse moves with the button held
 * re-raise mouse-down on the track thumb. The thumb's capture state is combined with those flags
 * into IsPressedOnThumb. OnApplyTemplate wires the drag handlers, and OnValueChanged re-shows the
 * edit thumb and resizes the playing-range border.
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
    /// The selection-range parts are looked up one by one and their wiring is skipped when absent.
    /// PART_Track and PART_Track_Thumb must exist, or OnApplyTemplate throws.
    /// </summary>
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    [TemplatePart(Name = "PART_HostSelectionRangeThumb", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumb", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbLower", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbHigher", Type = typeof(Thumb))]
    internal class SliderEx : Slider
    {
        [Obfuscation(Exclude = false, Feature = "-rename")]
        public static readonly DependencyProperty IsSizeChangeProperty = DependencyProperty.Register("IsSizeChange",typeof (bool),typeof (SliderEx),new PropertyMetadata(false));

        /// <summary>
        /// Its change callback raises IsPressedOnThumbChanged on every flip, so listeners hear both
        /// press and release.
        /// </summary>
        public static readonly DependencyProperty IsPressedOnThumbProperty =
            DependencyProperty.Register("IsPressedOnThumb", typeof(bool), typeof(SliderEx), new PropertyMetadata(false, PropertyChangedCallback));

        public static readonly DependencyProperty AlwaysShowThumbProperty =
            DependencyProperty.Register("AlwaysShowThumb", typeof(bool), typeof(SliderEx), new PropertyMetadata(false));
        public static readonly DependencyProperty ChangeValueToSelectionStartProperty =
            DependencyProperty.Register("ChangeValueToSelectionStart", typeof(bool), typeof(SliderEx), new PropertyMetadata(false));
        public static readonly DependencyProperty ChangeValueToSelectionEndProperty =
            DependencyProperty.Register("ChangeValueToSelectionEnd", typeof(bool), typeof(SliderEx), new PropertyMetadata(false));

        /// <summary>
        /// The style-key override makes a theme style keyed to SliderEx apply. The metadata
        /// override keeps the inherited IsMoveToPointEnabled default but adds a callback that
        /// attaches or detaches OnMouseMove.
        /// </summary>
        static SliderEx()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SliderEx), new FrameworkPropertyMetadata(typeof(SliderEx)));
            IsMoveToPointEnabledProperty.OverrideMetadata(typeof(SliderEx),
                new FrameworkPropertyMetadata(IsMoveToPointEnabledProperty.DefaultMetadata.DefaultValue,
                    OnIsMoveToPointEnabledPropertyChanged));
        
        }
        /// <summary>
        /// Only IsPressedOnThumb registers this callback, so the name check only matters if other
        /// properties reuse it.
        /// </summary>
        private static void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var ee = d as SliderEx;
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
        public void ShowThumb()
        {
            Thumb ss = (GetTemplateChild("PART_Track") as Track)?.Thumb;
            if (ss != null) ss.Visibility = Visibility.Visible;
        }
        /// <summary>
        /// Mirrors the value thumb's IsMouseCaptureWithin. IsPressedOnThumb is true while either
        /// this or _clickedInThumb is set.
        /// </summary>
        private bool _captureInThumb;
        /// <summary>
        /// Set by a left press while move-to-point is on and cleared on release. OnMouseMove
        /// forwards presses only while it is true.
        /// </summary>
        private volatile bool _clickedInSlider;
        private volatile bool _clickedInThumb;
        /// <summary>
        /// Holds the selection-range thumbs. Presses on an image inside it bypass move-to-point.
        /// </summary>
        private FrameworkElement _hostSelectionRangeThumb;

        private static void OnIsMoveToPointEnabledPropertyChanged(DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            ((SliderEx) d).HandleIsMoveToPointEnabled(((bool?)e.NewValue).GetValueOrDefault());
        }

        /// <summary>
        /// Dependency property callbacks fire only on an actual change, so the += and -= alternate
        /// and leave at most one subscription.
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

        /// <summary>
        /// Re-raises both the left-button and the generic mouse-down event on the track thumb,
        /// sourced at the pointer's original element. This lets the thumb handle a press while the
        /// button is held after a press elsewhere in the slider.
        /// </summary>
        private void OnMouseMove(object sender, MouseEventArgs args)
        {
            if (args.LeftButton == MouseButtonState.Pressed && _clickedInSlider)
            {
                var thumb = (GetTemplateChild("PART_Track") as Track)?.Thumb;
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
            if (track == null)
                throw new ArgumentNullException("PART_Track");

            Thumb thumb = track?.Thumb;
            Track trackThumb = GetTemplateChild("PART_Track_Thumb") as Track;
            if (trackThumb == null)
                throw new ArgumentNullException("PART_Track_Thumb");

            Thumb editThumb = trackThumb?.Thumb;
            if (thumb != null)
            {
                // Watches the thumb's capture state, which changes as a thumb press captures or
                // releases the mouse, and folds it into IsPressedOnThumb.
                var descriptor = DependencyPropertyDescriptor.FromProperty(IsMouseCaptureWithinProperty, typeof(Thumb));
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

            // May be null when the template lacks it. The null-conditional check in
            // OnPreviewMouseLeftButtonDown then treats every press as outside it.
            _hostSelectionRangeThumb = GetTemplateChild("PART_HostSelectionRangeThumb") as FrameworkElement;

            Thumb selectionStart = GetTemplateChild("PART_SelectionRangeThumbLower") as Thumb;
            if (selectionStart != null)
            {
                selectionStart.DragStarted += (sender, e)
                    => DragSelectionStartStarted?.Invoke(this, EventArgs.Empty);
                selectionStart.DragDelta += (sender, e) =>
                {
                    if (!IsSelectionRangeEnabled)
                        return;
                    var change = new Vector(e.HorizontalChange, e.VerticalChange);
                    // The upper bound keeps the start one unit below the end but never below
                    // Minimum + 1, so min ≤ max here. Example: Minimum 0, Maximum 100,
                    // SelectionEnd 40 give max 39. Dragging 25 px on a 500 px track adds 100 * 25
                    // / 500 = 5 units.
                    double diff = Maximum - Minimum, min = Minimum, max = Math.Max(Minimum + 1, Math.Min(SelectionEnd, Maximum) - 1), old = SelectionStart;
                    double valueChange;
                    if (Orientation == Orientation.Horizontal)
                        valueChange = diff * change.X / track.ActualWidth;
                    else
                        valueChange = diff * change.Y / track.ActualHeight;
                    // The cast to long truncates toward zero, so drags that move less than one
                    // unit per event are dropped and the start snaps to whole values. Example: old
                    // 10, valueChange 0.8 gives 10.
                    SelectionStart = EnsureRange((long) (old + valueChange), min, max);
                    // Value is assigned before the edit thumb is hidden, because the assignment
                    // runs OnValueChanged, which can make that thumb visible again.
                    if (ChangeValueToSelectionStart)
                    {
                        Value = SelectionStart;
                        if (editThumb != null) editThumb.Visibility = Visibility.Hidden;
                    }
                };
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
                        // The lower bound keeps the end one unit above the start but no higher
                        // than Maximum - 1, so min stays below max. Example: Maximum 100 and
                        // SelectionStart 20 give min 21, while SelectionStart 99.5 gives
                        // min(100.5, 99) = 99.
                        double diff = Maximum - Minimum, min = Math.Min(Math.Max(SelectionStart, Minimum) + 1, Maximum - 1), max = Maximum, old = SelectionEnd;
                        double valueChange;
                        if (Orientation == Orientation.Horizontal)
                            valueChange = diff * change.X / track.ActualWidth;
                        else
                            valueChange = diff * change.Y / track.ActualHeight;
                        SelectionEnd = EnsureRange((long) (old + valueChange), min, max);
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
            if (!IsMoveToPointEnabled)
            {
                return;
            }
            // Presses on an image inside the selection-range host reach the base slider with
            // move-to-point switched off, so Value does not jump to the click point. The finally
            // block restores the setting even if the base handler throws. Toggling the setting
            // also detaches and reattaches OnMouseMove, and the click flags stay unset.
            if (e.OriginalSource is DependencyObject && (_hostSelectionRangeThumb?.IsAncestorOf(e.OriginalSource as DependencyObject) ?? false))
            {
                if (e.OriginalSource is System.Windows.Controls.Image)
                {
                    try
                    {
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

            _clickedInSlider = true;
            // Once set here, _clickedInThumb keeps IsPressedOnThumb true until release, even if
            // the thumb never captures the mouse.
            if (!_clickedInThumb)
            {
                _clickedInThumb = true;
                IsPressedOnThumb = _clickedInThumb || _captureInThumb;
            }
            base.OnPreviewMouseLeftButtonDown(e);
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // The flags are cleared only while move-to-point is on, matching where they are set.
            // The base handler runs in every case.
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
            // Returns early only when a slider press is in progress but IsPressedOnThumb is false.
            // Otherwise the edit thumb is shown and the playing range is resized.
            if (!IsPressedOnThumb)
            {
                if (_clickedInSlider)
                {
                    return;
                }
            }

            var trackThumb = GetTemplateChild("PART_Track_Thumb") as Track;
            if (trackThumb == null)
                return;

            Thumb editThumb = trackThumb?.Thumb;
            if (editThumb != null)
            {
                editThumb.Visibility = Visibility.Visible;
                Border playingRange = GetTemplateChild("PART_PlayingRange") as Border;
                if (playingRange != null)
                {
                    // Scales Value by the selection border's width per unit of range. Example: a
                    // 200 px border, SelectionStart 0, SelectionEnd 100 and Value 25 give 200 /
                    // 100 * 25 = 50 px. A negative result is clamped to 0.
                    var width =
                        (GetTemplateChild("PART_SelectionRange") as Border).ActualWidth/(SelectionEnd - SelectionStart)*
                        Value;
                    playingRange.Width = width < 0 ? 0 : width;
                }
            }
        }

        /// <summary>
        /// Clamps value to [min, max], testing min first. Both drag handlers pass bounds with min ≤
        /// max.
        /// </summary>
        private static double EnsureRange(double value, double min, double max)
        {
            if (value < min)
            {
                return min;
            }
            if (value > max)
            {
                return max;
            }
            return value;
        }
    }
}
