/*
 * A Slider whose selection range is edited through three template thumbs: the lower one moves
 * SelectionStart, the higher one moves SelectionEnd, and the middle one shifts both by the same
 * amount. OnApplyTemplate wires all three. Their handlers share the drag origin and starting
 * selection through closure variables that DragStarted sets and DragDelta reads, so each delta is
 * measured from where the current drag began. Lengths are kept between MinSelection and
 * MaxSelection, with routed events raised at either limit. When IsMoveToPointEnabled is on, press
 * and release overrides track the held button, and IsPressedOnThumb merges that with the track
 * thumb's mouse capture.
 */
using System.Windows;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System;
using System.Windows.Input;
using System.Collections.ObjectModel;

namespace Zenvitor.LightEditorPro.Controls
{
    [TemplatePart(Name = "PART_SelectionRangeThumb", Type = typeof(System.Windows.Controls.Primitives.Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbLower", Type = typeof(System.Windows.Controls.Primitives.Thumb))]
    [TemplatePart(Name = "PART_SelectionRangeThumbHigher", Type = typeof(System.Windows.Controls.Primitives.Thumb))]
    [TemplatePart(Name = "PART_HostSelectionRangeThumb", Type = typeof(FrameworkElement))]
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]

    class PlayerSlider : Slider
    {
        /// <summary>
        /// Bubbling routed events raised from the DragDelta handlers when a dragged edge reaches
        /// the minimum-length bound (this one) or the maximum-length bound (the next one).
        /// </summary>
        public static readonly RoutedEvent MinSelectionLimitedEvent = EventManager.RegisterRoutedEvent(
          "MinSelectionLimited", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(PlayerSlider));

        public static readonly RoutedEvent MaxSelectionLimitedEvent = EventManager.RegisterRoutedEvent(
            "MaxSelectionLimited", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(PlayerSlider));

        /// <summary>
        /// Raised with the dragged thumb as source at the start and end of any of the three
        /// selection drags. The dragging event below is raised only by the middle thumb, once per
        /// DragDelta.
        /// </summary>
        public static readonly RoutedEvent RangeThumbDragStartedEvent = EventManager.RegisterRoutedEvent(
            "RangeThumbDragStarted", RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(PlayerSlider));

        public static readonly RoutedEvent RangeThumbDragCompletedEvent = EventManager.RegisterRoutedEvent(
            "RangeThumbDragCompleted", RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(PlayerSlider));

        public static readonly RoutedEvent RangeThumbDraggingEvent = EventManager.RegisterRoutedEvent(
            "RangeThumbDraggingEvent", RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(PlayerSlider));

        /// <summary>
        /// Changes to this property run PropertyChangedCallback, which forwards them to the
        /// IsPressedOnThumbChanged event.
        /// </summary>
        public static readonly DependencyProperty IsPressedOnThumbProperty =
            DependencyProperty.Register("IsPressedOnThumb", typeof(bool),
            typeof(PlayerSlider), new PropertyMetadata(false, PropertyChangedCallback)
           );

        public static readonly DependencyProperty FramerateProperty =
            DependencyProperty.Register("Framerate",
                typeof(int),
                typeof(PlayerSlider), new PropertyMetadata(10));

        public static readonly DependencyProperty ThumbnailsProperty =
            DependencyProperty.Register("Thumbnails",
                typeof(ObservableCollection<Thumbnail>),
                typeof(PlayerSlider),
                new PropertyMetadata(default(ObservableCollection<Thumbnail>)));

        public static readonly DependencyProperty ZoomRateProperty =
          DependencyProperty.Register(
              "ZoomRate",
              typeof(double),
              typeof(PlayerSlider), new PropertyMetadata(1d));

        /// <summary>
        /// Upper and lower bounds on SelectionEnd minus SelectionStart that the two edge thumbs
        /// enforce; both default to 0.
        /// </summary>
        public static readonly DependencyProperty MaxSelectionProperty =
            DependencyProperty.Register(
                "MaxSelection",
                typeof(double),
                typeof(PlayerSlider), new PropertyMetadata(0d));

        public static readonly DependencyProperty MinSelectionProperty =
            DependencyProperty.Register(
                "MinSelection",
                typeof(double),
                typeof(PlayerSlider), new PropertyMetadata(0d));

        /// <summary>
        /// Cache for the middle selection thumb, filled on the first read of RangeThumb.
        /// </summary>
        public Thumb rangeThumb = null;

        static PlayerSlider()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PlayerSlider), new FrameworkPropertyMetadata(typeof(PlayerSlider)));
            // Keeps the inherited default but adds a change callback, so MouseMove is subscribed
            // or unsubscribed whenever IsMoveToPointEnabled changes value; the callback does not
            // run for the default value itself.
            IsMoveToPointEnabledProperty.OverrideMetadata(
                typeof(PlayerSlider),
                new FrameworkPropertyMetadata(
                    IsMoveToPointEnabledProperty.DefaultMetadata.DefaultValue,
                    OnIsMoveToPointEnabledPropertyChanged));
        }

        public int Framerate
        {
            get { return (int)GetValue(FramerateProperty); }
            set { SetValue(FramerateProperty, value); }
        }

        public ObservableCollection<Thumbnail> Thumbnails
        {
            get { return (ObservableCollection<Thumbnail>)this.GetValue(ThumbnailsProperty); }
            set { this.SetValue(ThumbnailsProperty, value); }
        }

        public double ZoomRate
        {
            get { return (double)this.GetValue(ZoomRateProperty); }
            set { this.SetValue(ZoomRateProperty, value); }
        }

        public bool IsPressedOnThumb
        {
            get { return (bool)GetValue(IsPressedOnThumbProperty); }
            set { SetValue(IsPressedOnThumbProperty, value); }
        }

        public double MinSelection
        {
            get { return (double)GetValue(MinSelectionProperty); }
            set { SetValue(MinSelectionProperty, value); }
        }

        public double MaxSelection
        {
            get { return (double)GetValue(MaxSelectionProperty); }
            set { SetValue(MaxSelectionProperty, value); }
        }

        public Thumb RangeThumb
        {
            get
            {
                // GetTemplateChild is called only while the cache is null, and any exception
                // during the lookup yields null instead of propagating.
                try
                {

                    if (rangeThumb == null)
                    {
                        rangeThumb = this.GetTemplateChild("PART_SelectionRangeThumb") as Thumb;
                    }

                    return rangeThumb;
                }
                catch (Exception)
                {

                    return null;
                }
            }
        }

        /// <summary>
        /// 最小选区提示
        /// </summary>
        public event RoutedEventHandler MinSelectionLimited
        {
            add => AddHandler(MinSelectionLimitedEvent, value);
            remove => RemoveHandler(MinSelectionLimitedEvent, value);
        }

        /// <summary>
        /// 最大选区提示
        /// </summary>
        public event RoutedEventHandler MaxSelectionLimited
        {
            add => AddHandler(MaxSelectionLimitedEvent, value);
            remove => RemoveHandler(MaxSelectionLimitedEvent, value);
        }

        public event RoutedEventHandler RangeThumbDragStarted
        {
            add => AddHandler(RangeThumbDragStartedEvent, value);
            remove => RemoveHandler(RangeThumbDragStartedEvent, value);
        }

        public event RoutedEventHandler RangeThumbDragCompleted
        {
            add => AddHandler(RangeThumbDragCompletedEvent, value);
            remove => RemoveHandler(RangeThumbDragCompletedEvent, value);
        }

        public event RoutedEventHandler RangeThumbDragging
        {
            add => AddHandler(RangeThumbDraggingEvent, value);
            remove => RemoveHandler(RangeThumbDraggingEvent, value);
        }

        public event EventHandler DragSelectionStartStarted;
        public event EventHandler DragSelectionEndStarted;
        /// <summary>
        /// _captureInThumb mirrors the track thumb's IsMouseCaptureWithin. _clickedInSlider and
        /// _clickedInThumb are set on a left press and cleared on release, and only while
        /// move-to-point is on.
        /// </summary>
        private bool _captureInThumb;
        private volatile bool _clickedInSlider;
        private volatile bool _clickedInThumb;
        private FrameworkElement hostSelectionRangeThumb;

        public PlayerSlider()
        {
            Loaded += PlayerSlider_Loaded;
        }

        /// <summary>
        /// Change callback registered for IsPressedOnThumb. It checks the property name and raises
        /// the plain CLR event, which carries no arguments.
        /// </summary>
        private static void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = d as PlayerSlider;

            if (slider != null && e.Property.Name == "IsPressedOnThumb")
            {
                slider.IsPressedOnThumbChanged?.Invoke();
            }
        }

        public event Action IsPressedOnThumbChanged;

        private void PlayerSlider_Loaded(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// A null new value is treated as false.
        /// </summary>
        private static void OnIsMoveToPointEnabledPropertyChanged(DependencyObject d,
        DependencyPropertyChangedEventArgs e)
        {
            ((PlayerSlider)d).HandleIsMoveToPointEnabled(((bool?)e.NewValue) ?? false);
        }

        /// <summary>
        /// Change callbacks fire only when the value actually differs, so adds and removes
        /// alternate and the handler is never subscribed twice.
        /// </summary>
        private void HandleIsMoveToPointEnabled(bool value)
        {
            if (value) this.MouseMove += OnMouseMove;
            else this.MouseMove -= OnMouseMove;
        }

        private void OnMouseMove(object sender, MouseEventArgs args)
        {

            // While the left button stays held after a press that took the slider branch of
            // OnPreviewMouseLeftButtonDown, each move re-sends a left-button press, carrying the
            // original source, to the track's thumb.
            if (args.LeftButton == MouseButtonState.Pressed)
            {
                if (_clickedInSlider)
                {
                    var track = GetTemplateChild("PART_Track") as Track;
                    var thumb = track?.Thumb;
                    thumb?.RaiseEvent(new MouseButtonEventArgs(args.MouseDevice, args.Timestamp, MouseButton.Left)
                    {
                        RoutedEvent = UIElement.PreviewMouseLeftButtonDownEvent,
                        Source = args.OriginalSource
                    });
                }
            }
        }


        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Optional part: without it, no press is treated as falling inside the range-thumb
            // host.
            this.hostSelectionRangeThumb = this.GetTemplateChild("PART_HostSelectionRangeThumb") as FrameworkElement;

            var track = this.GetTemplateChild("PART_Track") as Track;
            // PART_Track is required, and without it template application stops with an exception;
            // every other part looked up here is optional.
            if (track == null)
            {
                throw new ArgumentNullException("PART_Track");
            }

            var thumb = track?.Thumb;

            if (thumb != null)
            {
                // Watches IsMouseCaptureWithin on the track thumb through a property descriptor
                // and refreshes IsPressedOnThumb whenever the capture state flips.
                var isMouseCaptureWithinProperty = DependencyPropertyDescriptor.FromProperty(IsMouseCaptureWithinProperty, typeof(Thumb));
                if (isMouseCaptureWithinProperty != null)
                {
                    isMouseCaptureWithinProperty.AddValueChanged(thumb, (o, e) =>
                    {
                        var t = o as Thumb;
                        if (t != null)
                        {
                            _captureInThumb = t.IsMouseCaptureWithin;
                            this.IsPressedOnThumb = _clickedInThumb || _captureInThumb;
                        }
                    });
                }
            }

            // Drag state shared by all three thumb handlers: the mouse position on the track when
            // a drag starts, and the selection edges at that moment.
            var dragStartMouseDown = new Point(0, 0);
            var startLocation = 0D;
            var endLocation = 0D;

            var selectionRangeThumbLowerElement = this.GetTemplateChild("PART_SelectionRangeThumbLower") as Thumb;
            if (selectionRangeThumbLowerElement != null)
            {
                selectionRangeThumbLowerElement.DragStarted += (sender, e) =>
                {
                    // Record the starting point; DragDelta measures the mouse from here rather
                    // than summing the event's incremental changes.
                    dragStartMouseDown = Mouse.GetPosition(track);
                    startLocation = SelectionStart;

                    this.DragSelectionStartStarted?.Invoke(this, EventArgs.Empty);

                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragStartedEvent, selectionRangeThumbLowerElement));
                };

                selectionRangeThumbLowerElement.DragDelta += (sender, e) =>
                {
                    if (this.IsSelectionRangeEnabled)
                    {

                        var pt = Mouse.GetPosition(track);
                        var delta = new Vector(pt.X - dragStartMouseDown.X, pt.Y - dragStartMouseDown.Y);

                        // Allowed range for the new start: no lower than Minimum or End minus
                        // MaxSelection, and no higher than End minus MinSelection (capped at
                        // Maximum, floored at Minimum). With End 600, MaxSelection 400 and
                        // MinSelection 50, that range is 200..550.
                        var totalRange = Maximum - Minimum;
                        var min = Math.Max(this.Minimum, this.SelectionEnd - MaxSelection);
                        var max = Math.Max(this.Minimum, Math.Min(this.SelectionEnd - MinSelection, this.Maximum));

                        var begin = this.SelectionStart;

                        double position;
                        // Converts the pixel offset into value units by the track's size. With
                        // Minimum 0, Maximum 1000 and a track 500 pixels wide, a 50-pixel drag
                        // gives 100.
                        if (this.Orientation == Orientation.Horizontal)
                        {
                            position = totalRange * delta.X / track.ActualWidth;
                        }
                        else
                        {
                            position = totalRange * delta.Y / track.ActualHeight;
                        }

                        var value = startLocation + position;

                        // Limit events fire on the unclamped value, before it is pulled back into
                        // range, so they repeat on every delta while the mouse stays past the
                        // bound.
                        if (value <= this.SelectionEnd - MaxSelection)
                        {
                            this.RaiseEvent(new RoutedEventArgs(MaxSelectionLimitedEvent, this));
                        }
                        else if (value >= this.SelectionEnd - MinSelection)
                        {
                            this.RaiseEvent(new RoutedEventArgs(MinSelectionLimitedEvent, this));
                        }

                        // The cast to long drops the fraction before clamping, so SelectionStart
                        // moves in whole units: 199.7 becomes 199, then 200 with the bounds above.
                        this.SelectionStart = EnsureRange((long)value, min, max);
                    }
                };

                selectionRangeThumbLowerElement.DragCompleted += (sender, e) =>
                {
                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragCompletedEvent, selectionRangeThumbLowerElement));
                };
            }


            var selectionRangeThumbHigherElement = this.GetTemplateChild("PART_SelectionRangeThumbHigher") as Thumb;
            if (selectionRangeThumbHigherElement != null)
            {
                selectionRangeThumbHigherElement.DragStarted += (sender, e) =>
                {
                    dragStartMouseDown = Mouse.GetPosition(track);
                    endLocation = SelectionEnd;

                    this.DragSelectionEndStarted?.Invoke(this, EventArgs.Empty);

                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragStartedEvent, selectionRangeThumbHigherElement));
                };

                selectionRangeThumbHigherElement.DragDelta += (sender, e) =>
                {
                    if (this.IsSelectionRangeEnabled)
                    {
                        var pt = Mouse.GetPosition(track);
                        var delta = new Vector(pt.X - dragStartMouseDown.X, pt.Y - dragStartMouseDown.Y);

                        var totalRange = Maximum - Minimum;
                        // Bounds for the new end: at least Start plus MinSelection (floored at
                        // Minimum, capped at Maximum) and at most Start plus MaxSelection (capped
                        // at Maximum). With Start 200, MinSelection 50, MaxSelection 400 and
                        // Maximum 1000, that range is 250..600.
                        var min = Math.Min(Math.Max(SelectionStart + MinSelection, this.Minimum), Maximum);
                        var max = Math.Min(this.Maximum, SelectionStart + MaxSelection);

                        var location = SelectionEnd;
                        double position;
                        if (this.Orientation == Orientation.Horizontal)
                        {
                            position = totalRange * delta.X / track.ActualWidth;
                        }
                        else
                        {
                            position = totalRange * delta.Y / track.ActualHeight;
                        }
                        var value = endLocation + position;
                        // Mirror of the lower thumb: reaching Start plus MinSelection reports the
                        // minimum limit, and reaching Start plus MaxSelection reports the maximum
                        // one.
                        if (value <= SelectionStart + MinSelection)
                        {
                            this.RaiseEvent(new RoutedEventArgs(MinSelectionLimitedEvent, this));
                        }
                        else if (value >= SelectionStart + MaxSelection)
                        {
                            this.RaiseEvent(new RoutedEventArgs(MaxSelectionLimitedEvent, this));
                        }

                        // Same truncate-then-clamp step as for SelectionStart.
                        this.SelectionEnd = EnsureRange((long)value, min, max);
                    }
                };

                selectionRangeThumbHigherElement.DragCompleted += (sender, e) =>
                {
                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragCompletedEvent, selectionRangeThumbHigherElement));
                };
            }

            var selectionRangeThumbElement = this.GetTemplateChild("PART_SelectionRangeThumb") as Thumb;
            if (selectionRangeThumbElement != null)
            {
                selectionRangeThumbElement.DragStarted += (sender, e) =>
                {
                    // The middle thumb records both edges and raises both start notifications,
                    // since it moves both.
                    dragStartMouseDown = Mouse.GetPosition(track);
                    startLocation = SelectionStart;
                    endLocation = SelectionEnd;

                    this.DragSelectionStartStarted?.Invoke(this, EventArgs.Empty);
                    this.DragSelectionEndStarted?.Invoke(this, EventArgs.Empty);

                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragStartedEvent, selectionRangeThumbElement));
                };

                selectionRangeThumbElement.DragDelta += (sender, e) =>
                {
                    if (this.IsSelectionRangeEnabled)
                    {
                        var pt = Mouse.GetPosition(track);
                        var delta = new Vector(pt.X - dragStartMouseDown.X, pt.Y - dragStartMouseDown.Y);

                        var totalRange = Maximum - Minimum;

                        double position;
                        if (this.Orientation == Orientation.Horizontal)
                        {
                            position = totalRange * delta.X / track.ActualWidth;
                        }
                        else
                        {
                            position = totalRange * delta.Y / track.ActualHeight;
                        }

                        // Both edges move by the same amount when they stay inside
                        // Minimum..Maximum. Otherwise the shift is cut so that the edge that would
                        // leave the range lands exactly on it, keeping the length. For example,
                        // with start 100, end 300 and Minimum 0, a shift of -150 becomes -100,
                        // giving 0 and 200.
                        if (startLocation + position >= Minimum && endLocation + position <= Maximum)
                        {
                            this.SelectionStart = (long)(startLocation + position);
                            this.SelectionEnd = (long)(endLocation + position);
                        }
                        else
                        {
                            if (startLocation + position < Minimum)
                            {
                                var value = Minimum - startLocation;
                                this.SelectionStart = (long)(startLocation + value);
                                this.SelectionEnd = (long)(endLocation + value);
                            }
                            else if (endLocation + position > Maximum)
                            {
                                var value = Maximum - endLocation;
                                this.SelectionStart = (long)(startLocation + value);
                                this.SelectionEnd = (long)(endLocation + value);
                            }
                        }
                    }
                    // Raised on every delta of the middle thumb, including when
                    // IsSelectionRangeEnabled is false and nothing moved.
                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDraggingEvent, selectionRangeThumbElement));
                };

                selectionRangeThumbElement.DragCompleted += (sender, e) =>
                {
                    this.RaiseEvent(new RoutedEventArgs(RangeThumbDragCompletedEvent, selectionRangeThumbElement));
                };
            }

        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // This override does anything only while move-to-point is on; otherwise the base
            // handler is not called either.
            if (this.IsMoveToPointEnabled)
            {
                // A press inside the range-thumb host runs the base handler with move-to-point
                // switched off, so the Slider value does not jump to the press point. The finally
                // restores the setting, and the off/on pair also removes and re-adds the MouseMove
                // subscription.
                if ((e.OriginalSource is DependencyObject) && (this.hostSelectionRangeThumb?.IsAncestorOf(e.OriginalSource as DependencyObject) ?? false))
                {
                    try
                    {
                        this.IsMoveToPointEnabled = false;
                        base.OnPreviewMouseLeftButtonDown(e);
                    }
                    finally
                    {
                        this.IsMoveToPointEnabled = true;
                    }
                }
                else
                {
                    // Any other press marks the button as held in the slider and as pressed on the
                    // thumb, then lets the base Slider handle the press.
                    this._clickedInSlider = true;

                    if (!this._clickedInThumb)
                    {
                        this._clickedInThumb = true;
                        this.IsPressedOnThumb = this._clickedInThumb || this._captureInThumb;
                    }

                    base.OnPreviewMouseLeftButtonDown(e);
                }
            }
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            if (this.IsMoveToPointEnabled)
            {
                // Release clears both press flags, so IsPressedOnThumb stays true only while the
                // track thumb still holds mouse capture; the base handler runs either way.
                this._clickedInSlider = false;

                if (this._clickedInThumb)
                {
                    this._clickedInThumb = false;
                    this.IsPressedOnThumb = this._clickedInThumb || this._captureInThumb;
                }
            }

            base.OnPreviewMouseLeftButtonUp(e);
        }

        /// <summary>
        /// Clamps value into min..max, checking min first.
        /// </summary>
        private static double EnsureRange(double value, double min, double max)
        {
            return
                (value < min) ? min :
                (value > max) ? max : value;
        }
    }
}
