/*
 * Extends the WPF slider with a draggable selection range and thumb-press tracking, plus two
 * subclasses: one that reports the value under the mouse, and one that positions a mark at a given
 * value. SliderEx wires its template parts in OnApplyTemplate, where the lower and higher range
 * thumbs turn drag pixels into SelectionStart/SelectionEnd changes. When IsMoveToPointEnabled is
 * on, the preview mouse handlers, a MouseMove handler and a capture watcher on the track thumb
 * share flags that together drive IsPressedOnThumb. OnValueChanged re-shows the edit thumb and
 * sizes a playing-range border in proportion to Value.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.WPS;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Controls.Primitives;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// Besides the parts named here, OnApplyTemplate requires PART_Track and throws without it,
    /// while PART_Track_Thumb, PART_PlayingRange and PART_SelectionRange are looked up only when
    /// present.
    /// </summary>
    [TemplatePart(Name = "PART_HostSelectionRangeThumb", Type = typeof(Thumb))]
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    [TemplatePart(Name = "PART_SelectionRangeThumb", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbLower", Type = typeof(Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbHigher", Type = typeof(Thumb))]
    class SliderEx : Slider
    {
        [Obfuscation(Exclude = false, Feature = "-rename")]
        public static readonly DependencyProperty IsSizeChangeProperty =
        DependencyProperty.Register("IsSizeChange", typeof(bool), typeof(SliderEx),
        new PropertyMetadata(false));

        /// <summary>
        /// Its callback raises IsPressedOnThumbChanged. The value is always recomputed as the click
        /// flag OR the capture flag, so it stays true while either source reports a press.
        /// </summary>
        public static readonly DependencyProperty IsPressedOnThumbProperty =
            DependencyProperty.Register("IsPressedOnThumb", typeof(bool), typeof(SliderEx), new PropertyMetadata(false, PropertyChangedCallback));


        public static readonly DependencyProperty AlwaysShowThumbProperty = DependencyProperty.Register("AlwaysShowThumb", typeof(bool), typeof(SliderEx), new PropertyMetadata(false));

        /// <summary>
        /// When true, each drag step of the lower range thumb also copies SelectionStart into Value
        /// and hides the edit thumb from PART_Track_Thumb.
        /// </summary>
        public static readonly DependencyProperty ChangeValueToSelectionStartProperty =
            DependencyProperty.Register(
                "ChangeValueToSelectionStart",
                typeof(bool),
                typeof(SliderEx),
                new PropertyMetadata(false));



        /// <summary>
        /// When true, each drag step of the higher range thumb also copies SelectionEnd into Value
        /// and hides the edit thumb.
        /// </summary>
        public static readonly DependencyProperty ChangeValueToSelectionEndProperty =
            DependencyProperty.Register(
                "ChangeValueToSelectionEnd",
                typeof(bool),
                typeof(SliderEx),
                new PropertyMetadata(false));



        /// <summary>
        /// Used only by IsPressedOnThumbProperty; the name check ignores any other property routed
        /// here.
        /// </summary>
        private static void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = d as SliderEx;
            if (slider != null && e.Property.Name == "IsPressedOnThumb")
            {
                slider.IsPressedOnThumbChanged?.Invoke();
            }
        }


        /// <summary>
        /// Raised from the DragStarted handler of PART_SelectionRangeThumbLower, and
        /// DragSelectionEndStarted likewise from PART_SelectionRangeThumbHigher.
        /// </summary>
        public event EventHandler DragSelectionStartStarted;
        public event EventHandler DragSelectionEndStarted;

        public event Action IsPressedOnThumbChanged;

        public bool IsSizeChange
        {
            get => (bool)GetValue(IsSizeChangeProperty);
            set => SetValue(IsSizeChangeProperty, value);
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

        static SliderEx()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(SliderEx), new FrameworkPropertyMetadata(typeof(SliderEx)));
            // Keeps the base default value but adds a change callback. The callback runs only on
            // changes, so the MouseMove handler is attached only after the flag changes to true,
            // not by the default alone.
            IsMoveToPointEnabledProperty.OverrideMetadata(typeof(SliderEx), new FrameworkPropertyMetadata(IsMoveToPointEnabledProperty.DefaultMetadata.DefaultValue, OnIsMoveToPointEnabledPropertyChanged));
        }

        public Thickness Offset = new Thickness(11, 1, 0, 0);
        /// <summary>
        /// Acts on the main PART_Track thumb, not the edit thumb that OnValueChanged and the range
        /// drags show or hide.
        /// </summary>
        public void ShowThumb()
        {
            Thumb thumb = (GetTemplateChild("PART_Track") as Track)?.Thumb;
            if (thumb != null)
            {
                thumb.Visibility = Visibility.Visible;
            }
        }

      
        private static void OnIsMoveToPointEnabledPropertyChanged(
            DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((SliderEx)d).HandleIsMoveToPointEnabled(e.NewValue as bool? ?? false);
        }



        /// <summary>
        /// Attaches or detaches OnMouseMove as move-to-point is turned on or off. The temporary
        /// toggle in OnPreviewMouseLeftButtonDown therefore detaches and reattaches it around each
        /// click on the range thumb image.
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
        /// For every move while the left button is held after a press inside the slider, replays a
        /// preview and a normal left-button-down on the track thumb. The preview event tunnels
        /// through this slider, so OnPreviewMouseLeftButtonDown runs again for each move.
        /// </summary>
        private void OnMouseMove(object sender, MouseEventArgs args)
        {
            if (args.LeftButton == MouseButtonState.Pressed)
            {
                if (_clickedInSlider)
                {
                    var thumb = (GetTemplateChild("PART_Track") as Track)?.Thumb;
                    thumb?.RaiseEvent(new MouseButtonEventArgs(args.MouseDevice, args.Timestamp, MouseButton.Left)
                    {
                        RoutedEvent = PreviewMouseLeftButtonDownEvent,
                        Source = args.OriginalSource
                    });
                    thumb?.RaiseEvent(new MouseButtonEventArgs(args.MouseDevice, args.Timestamp, MouseButton.Left)
                    {
                        RoutedEvent = MouseLeftButtonDownEvent,
                        Source = args.OriginalSource
                    });
                }
            }
        }

        /// <summary>
        /// Mirrors IsMouseCaptureWithin of the track thumb and is updated by the value-changed
        /// watcher set up in OnApplyTemplate.
        /// </summary>
        private bool _captureInThumb;
        /// <summary>
        /// Set on a press and cleared on release, and only while move-to-point is enabled.
        /// OnMouseMove and OnValueChanged read it.
        /// </summary>
        private volatile bool _clickedInSlider;
        private volatile bool _clickedInThumb;

        /// <summary>
        /// Clicks on an Image inside this element bypass move-to-point; see
        /// OnPreviewMouseLeftButtonDown.
        /// </summary>
        private FrameworkElement _hostSelectionRangeThumb;


        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            var track = GetTemplateChild("PART_Track") as Track;
            if (track == null)
            {
                throw new ArgumentNullException("PART_Track");
            }

            Thumb thumb = track?.Thumb;

            var editTrack = GetTemplateChild("PART_Track_Thumb") as Track;
            Thumb editThumb = null;
            if (editTrack != null)
            {
                editThumb = editTrack?.Thumb;
            }

            if (thumb != null)
            {

                // Watches the thumb's mouse capture so that a drag holding capture keeps
                // IsPressedOnThumb true even after the click flag is cleared.
                DependencyPropertyDescriptor descriptor = DependencyPropertyDescriptor.FromProperty(UIElement.IsMouseCaptureWithinProperty, typeof(Thumb));
                descriptor?.AddValueChanged(thumb, (o, e) =>
                {
                    Thumb item = o as Thumb;
                    if (item != null)
                    {
                        _captureInThumb = item.IsMouseCaptureWithin;
                        IsPressedOnThumb = _clickedInThumb || _captureInThumb;
                    }
                });
            }

            _hostSelectionRangeThumb = GetTemplateChild("PART_HostSelectionRangeThumb") as FrameworkElement;

            var lowerThumb = GetTemplateChild("PART_SelectionRangeThumbLower") as Thumb;
            // The higher thumb is looked up and wired only inside this block, so its handlers
            // exist only when the lower thumb is present too.
            if (lowerThumb != null)
            {
                lowerThumb.DragStarted += (sender, e) =>
                {
                    DragSelectionStartStarted?.Invoke(this, EventArgs.Empty);
                };

                lowerThumb.DragDelta += (sender, e) =>
                {
                    if (IsSelectionRangeEnabled)
                    {
                        var delta = new Vector(e.HorizontalChange, e.VerticalChange);
                        var range = this.Maximum - this.Minimum;
                        var minWidth = this.Minimum;
                        // Keeps the start at least one unit below the end: with SelectionEnd 500
                        // and Maximum 1000 the upper limit is 499; it never drops below Minimum +
                        // 1.
                        var maxWidth = Math.Max(this.Minimum + 1, Math.Min(this.SelectionEnd, this.Maximum) - 1);
                        var srcWidth = this.SelectionStart;
                        // Converts the pixel drag into value units along the orientation axis.
                        // With Minimum 0, Maximum 1000 and a 500-pixel track, a 10-pixel drag
                        // gives 1000 * 10 / 500 = 20.
                        var myWidth = Orientation == Orientation.Horizontal ? range * delta.X / track.ActualWidth : range * delta.Y / track.ActualHeight;

                        // The sum is cast to long before clamping, so fractions are truncated
                        // toward zero: 120.6 becomes 120.
                        SelectionStart = EnsureRange((long)(srcWidth + myWidth), minWidth, maxWidth);

                        if (ChangeValueToSelectionStart)
                        {
                            Value = SelectionStart;
                            if (editThumb != null)
                            {
                                editThumb.Visibility = Visibility.Hidden;
                            }
                        }
                    }
                };

                var higherThumb = GetTemplateChild("PART_SelectionRangeThumbHigher") as Thumb;
                if (higherThumb != null)
                {
                    higherThumb.DragStarted += (sender, e) =>
                    {
                        DragSelectionEndStarted?.Invoke(this, EventArgs.Empty);
                    };

                    higherThumb.DragDelta += (sender, e) =>
                    {
                        if (IsSelectionRangeEnabled)
                        {
                            var delta = new Vector(e.HorizontalChange, e.VerticalChange);
                            var range = this.Maximum - this.Minimum;
                            // Mirror of the lower thumb's limit: the end stays at least one unit
                            // above max(SelectionStart, Minimum), and the limit is capped at
                            // Maximum - 1.
                            var minWidth = Math.Min(Math.Max(this.SelectionStart, this.Minimum) + 1, this.Maximum - 1);
                            var maxWidth = this.Maximum;
                            var srcWidth = this.SelectionEnd;
                            var myWidth = Orientation == Orientation.Horizontal ? range * delta.X / track.ActualWidth : range * delta.Y / track.ActualHeight;

                            SelectionEnd = EnsureRange((long)(srcWidth + myWidth), minWidth, maxWidth);

                            if (ChangeValueToSelectionEnd)
                            {
                                Value = SelectionEnd;
                                if (editThumb != null)
                                {
                                    editThumb.Visibility = Visibility.Hidden;
                                }
                            }
                        }
                    };
                }
            }
        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (IsMoveToPointEnabled)
            {
                // A press on an Image inside the host range thumb runs the base handler with
                // move-to-point off, so the value does not jump to the click. The finally block
                // restores the flag even if the base handler throws. This branch does not set the
                // click flags.
                if (e.OriginalSource is DependencyObject &&
                    _hostSelectionRangeThumb?.IsAncestorOf((DependencyObject)e.OriginalSource) == true &&
                        e.OriginalSource is Image)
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
                }
                else
                {
                    // Any other press marks the slider as clicked and also sets the thumb-click
                    // flag, so IsPressedOnThumb becomes true on every such press, not only presses
                    // on the thumb itself.
                    _clickedInSlider = true;

                    if (!_clickedInThumb)
                    {
                        _clickedInThumb = true;
                        IsPressedOnThumb = _clickedInThumb || _captureInThumb;
                    }

                    // When move-to-point is off, none of this method runs, including the base
                    // handler.
                    base.OnPreviewMouseLeftButtonDown(e);
                }
            }
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // The flags are cleared only while move-to-point is on, matching where they are set;
            // the base handler runs either way.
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
            // Skips the visual update when a press inside the slider is in progress but
            // IsPressedOnThumb is false.
            if (!IsPressedOnThumb && _clickedInSlider) return;
            if (!(GetTemplateChild("PART_Track_Thumb") is Track trackThumb)) return;
            Thumb thumb = trackThumb?.Thumb;
            if (thumb != null)
            {
                thumb.Visibility = Visibility.Visible;

                if (GetTemplateChild("PART_PlayingRange") is Border playingRange)
                {
                    var selectRange = GetTemplateChild("PART_SelectionRange") as Border;
                    // Scales the selection border's pixel width by Value over the selection span.
                    // For a width of 300, a selection from 0 to 600 and Value 200, the result is
                    // 300 / 600 * 200 = 100; negative results become 0.
                    var width = selectRange.ActualWidth / (this.SelectionEnd - this.SelectionStart) * this.Value;
                    playingRange.Width = width < 0 ? 0 : width;
                }
            }
        }

        /// <summary>
        /// Checks min first, so when min exceeds max the result is min for low values and max for
        /// high ones. With min 0 and max 499, 520 gives 499.
        /// </summary>
        private static double EnsureRange(double value, double min, double max)
        {
            return value < min ? min : value > max ? max : value;
        }
    }

    /// <summary>
    /// Publishes the value under the mouse in HoverValue and toggles IsShowTooltip so a template
    /// can show it.
    /// </summary>
    class SliderEx2 : SliderEx
    {
        public static readonly DependencyProperty HoverValueProperty =
            DependencyProperty.Register("HoverValue", typeof(double), typeof(SliderEx2), new PropertyMetadata(0.0));

        public static readonly DependencyProperty IsShowTooltipProperty =
            DependencyProperty.Register("IsShowTooltip", typeof(bool), typeof(SliderEx2), new PropertyMetadata(false));

        public double HoverValue
        {
            get { return (double)GetValue(HoverValueProperty); }
            set { SetValue(HoverValueProperty, value); }
        }

        public bool IsShowTooltip
        {
            get { return (bool)GetValue(IsShowTooltipProperty); }
            set { SetValue(IsShowTooltipProperty, value); }
        }



        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            try
            {
                // Setting false then true ensures a real property change on every move; setting
                // true on its own would notify nothing once the value is already true.
                IsShowTooltip = false;
                IsShowTooltip = true;
                double position = e.GetPosition(this).X;
                double width = this.ActualWidth;
                // Maps the x position linearly from 0 to Maximum, ignoring Minimum. With the mouse
                // at x = 50 on a 200-wide slider with Maximum 100, HoverValue is floor(25) = 25.
                HoverValue = Math.Floor((position / width) * this.Maximum);
            }
            catch
            {
                // Any exception during the calculation resets HoverValue to 0 instead of
                // propagating.
                HoverValue = 0;
            }
        }
    }

    /// <summary>
    /// Exposes MarkLeft, the pixel offset of MarkValue across the slider's width, for a template to
    /// position a mark with MarkText.
    /// </summary>
    internal class SliderEx3 : SliderEx
    {
        public static readonly DependencyProperty MarkTextProperty =
            DependencyProperty.Register("MarkText", typeof(string), typeof(SliderEx3), new PropertyMetadata(""));
        public static readonly DependencyProperty MarkValueProperty =
            DependencyProperty.Register("MarkValue", typeof(double), typeof(SliderEx3), new PropertyMetadata(0.0, OnMarkValueChanged));
        public static readonly DependencyProperty MarkLeftProperty =
            DependencyProperty.Register("MarkLeft", typeof(double), typeof(SliderEx3), new PropertyMetadata(0.0));
        public static readonly DependencyProperty ShowMarkProperty =
            DependencyProperty.Register("ShowMark", typeof(bool), typeof(SliderEx3), new PropertyMetadata(true, OnShowMarkChanged));
        public static readonly DependencyProperty MarkWidthProperty =
            DependencyProperty.Register("MarkWidth", typeof(double), typeof(SliderEx3), new PropertyMetadata(2.0));

        public string MarkText
        {
            get { return (string)GetValue(MarkTextProperty); }
            set { SetValue(MarkTextProperty, value); }
        }

        public double MarkValue
        {
            get { return (double)GetValue(MarkValueProperty); }
            set { SetValue(MarkValueProperty, value); }
        }

        /// <summary>
        /// Read-only from outside; it is recomputed by UpdateMarkLeft whenever MarkValue, ShowMark,
        /// Maximum or the rendered size changes.
        /// </summary>
        public double MarkLeft
        {
            get { return (double)GetValue(MarkLeftProperty); }
            private set { SetValue(MarkLeftProperty, value); }
        }

        public bool ShowMark
        {
            get { return (bool)GetValue(ShowMarkProperty); }
            set { SetValue(ShowMarkProperty, value); }
        }

        /// <summary>
        /// The setter is private and no shown code calls it, so the width stays at its default of 2
        /// unless set through the dependency property.
        /// </summary>
        public double MarkWidth
        {
            get { return (double)GetValue(MarkWidthProperty); }
            private set { SetValue(MarkWidthProperty, value); }
        }

        private static void OnMarkValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = (SliderEx3)d;
            slider.UpdateMarkLeft();
        }

        private static void OnShowMarkChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = (SliderEx3)d;
            slider.UpdateMarkLeft();
        }

        protected override void OnMaximumChanged(double oldMaximum, double newMaximum)
        {
            base.OnMaximumChanged(oldMaximum, newMaximum);
            UpdateMarkLeft();
        }

        private void UpdateMarkLeft()
        {
            // Falls back to 0 when the mark is hidden, the range is empty or inverted, or the
            // layout has no width yet, which also avoids dividing by zero.
            if (ShowMark && this.Maximum > this.Minimum && !double.IsNaN(this.ActualWidth) && this.ActualWidth > 0)
            {
                var pixelsPerUnit = (this.Maximum - this.Minimum) / this.ActualWidth;
                // Despite its name, pixelsPerUnit holds units per pixel. With Minimum 0, Maximum
                // 100 and ActualWidth 200 it is 0.5, so MarkValue 25 gives MarkLeft 25 / 0.5 = 50.
                MarkLeft = (MarkValue - this.Minimum) / pixelsPerUnit;
            }
            else
            {
                MarkLeft = 0;
            }
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            // ActualWidth changes do not raise the other callbacks, so the offset is recomputed
            // here after each layout resize.
            UpdateMarkLeft();
        }
    }

}
