/*
 * Draws a soft rounded shadow ring in a separate borderless, non-activating popup window that
 * tracks a parent control on another form. The constructor wires a repaint subject that batches
 * Refresh requests into 50 ms windows and then renders into a 32-bit bitmap, shown through
 * layered-window drawing when the OS supports it or as a background image keyed transparent
 * otherwise. OnLoad hooks the parent control's and owner form's events and calls Initialize, which
 * sizes the window to the control's screen rectangle inflated by ShadowThickness and BlackSides
 * and starts a 50 ms position poll. Painting stays suspended from construction until OnShown, and
 * every subscription ends when Dispose cancels _cancelSubscribe.
 */
namespace Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive
{
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Drawing.Imaging;
    using System.Linq.Expressions;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using System.Reactive;
    using System.Reactive.Concurrency;
    using System.Reactive.Linq;
    using System.Reactive.Subjects;
    using System.Threading;
    using CustomTypes;
    using Global;
    using Infrastructure.Api;
    using Infrastructure.Extension;
    using Infrastructure.Helper;

    public partial class ShadowWindow : Form, INotifyPropertyChanging, INotifyPropertyChanged
    {
        /// <summary>
        /// Cancelled in Dispose; both the repaint subscription and every polling subscription
        /// started by Initialize pass its token, so cancelling it stops all of them.
        /// </summary>
        private readonly CancellationTokenSource _cancelSubscribe;
        /// <summary>
        /// Refresh pushes true here; the pipeline built in the constructor turns bursts of pushes
        /// into at most one RePaint per 50 ms window.
        /// </summary>
        private readonly ISubject<bool> _rePaintSubject;
        private Size _originalSize;
        private Size _sourceOriginalSize;
        /// <summary>
        /// Set by RePaint when a paint is requested while _rePainting is true, so ResumeRePaint
        /// knows to run the skipped paint.
        /// </summary>
        private volatile bool _rePaint;
        private volatile bool _rePainting;
        /// <summary>
        /// Set when a repaint is asked for before the window handle exists; OnHandleCreated checks
        /// it and calls Refresh again.
        /// </summary>
        private volatile bool _needRePaint;

        static ShadowWindow()
        {
            // Computed once per process; it picks both the WS_EX_LAYERED style in CreateParams and
            // the drawing path in RePaint.
            SupportsLayered = OSFeature.Feature.GetVersionPresent(OSFeature.LayeredWindows) != null;
        }

        /// <summary>
        /// The parent control must already sit on a form, because that form becomes Owner and its
        /// move and close events drive this window.
        /// </summary>
        public ShadowWindow(Control parentControl)
        {
            if (parentControl == null)
                throw new ArgumentNullException("parentControl");

            ParentControl = parentControl;
            // Setting Owner makes this an owned window of the parent control's form.
            Owner = ParentControl.FindForm();

            if (Owner == null)
                throw new ArgumentException("parentControl.FindForm()");

            _cancelSubscribe = new CancellationTokenSource();
            _rePaintSubject = new Subject<bool>();
            // Window splits the pushes into 50 ms slices, LastOrDefaultAsync keeps each slice's
            // last value (false for an empty slice), Switch flattens them and Where drops false,
            // so ten Refresh calls inside one slice cause one paint.
            _rePaintSubject.Window(TimeSpan.FromMilliseconds(50))
                           .Select(observable => observable.LastOrDefaultAsync())
                           .Switch()
                           .Where(doit => doit)
                           .ObserveOn(new ControlSchedulerEx(this))
                           .Subscribe(doit =>
                                      {
                                          // base.Refresh is called rather than this.Refresh, since
                                          // the override would push into the subject again.
                                          RePaint();
                                          base.Refresh();
                                      },
                                      _cancelSubscribe.Token);

            // These defaults are set before InitializeComponent; ArcRadiusOuter adds them together
            // with ShadowThickness to shape the outer edge.
            CornerRadius = new ArcRadius(6);
            CornerRadiusAdjust = new ArcRadius(3);
            ShadowThickness = 6;
            ShadowColor = Color.FromArgb(64, Color.Black);

            InitializeComponent();

            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
            Margin = Padding = Padding.Empty;
            BackColor = Color.FromArgb(64, Color.White);
            ForeColor = Color.White;
            // Without layered windows the rendered bitmap becomes the BackgroundImage, stretched
            // over the client area, and pixels equal to BackColor are keyed out.
            if (!SupportsLayered)
            {
                BackgroundImageLayout = ImageLayout.Stretch;
                TransparencyKey = BackColor;
            }

            // Paints stay deferred until OnShown calls ResumeRePaint, so nothing is drawn before
            // the form is first shown.
            SuspendRePaint();
        }

        protected bool InDesigner
        {
            // True if any one of the three design-time checks holds.
            get { return DesignMode || GetService(typeof(IDesignerHost)) != null || LicenseManager.UsageMode == LicenseUsageMode.Designtime; }
        }

        public static bool SupportsLayered { get; private set; }

        public Control ParentControl { get; private set; }

        public ArcRadiusF CornerRadius { get; set; }

        public ArcRadiusF CornerRadiusAdjust { get; set; }

        public Color ShadowColor { get; set; }

        public Size BlackSides { get; set; }

        [DefaultValue(6)]
        public int ShadowThickness { get; set; }

        /// <summary>
        /// Setting this also sets OriginalSize, which re-runs Initialize once the handle exists.
        /// </summary>
        public Size SourceOriginalSize
        {
            get { return _sourceOriginalSize; }
            set
            {
                _sourceOriginalSize = value;
                OriginalSize = value;
            }
        }

        /// <summary>
        /// The aspect ratio that Initialize and the size handler use to work out BlackSides; an
        /// empty size leaves BlackSides as it was.
        /// </summary>
        protected Size OriginalSize
        {
            get { return _originalSize; }
            set
            {
                _originalSize = value;
                if (IsHandleCreated)
                {
                    Initialize();
                }
            }
        }

        private ArcRadiusF ArcRadiusInner
        {
            get { return CornerRadius; }
        }

        /// <summary>
        /// Each corner is the inner radius plus the DPI-adjusted shadow thickness plus the adjust
        /// value; with the defaults at ScaleX 1 that is 6 + 6 + 3 = 15.
        /// </summary>
        private ArcRadiusF ArcRadiusOuter
        {
            get
            {
                return new ArcRadiusF(CornerRadius.LeftTop + ShadowThickness / DpiEx.ScaleX + CornerRadiusAdjust.LeftTop,
                                      CornerRadius.RightTop + ShadowThickness / DpiEx.ScaleX + CornerRadiusAdjust.RightTop,
                                      CornerRadius.LeftBottom + ShadowThickness / DpiEx.ScaleX + CornerRadiusAdjust.LeftBottom,
                                      CornerRadius.RightBottom + ShadowThickness / DpiEx.ScaleX + CornerRadiusAdjust.RightBottom);
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                // WS_EX_NOACTIVATE keeps the shadow from taking focus when shown; WS_EX_LAYERED is
                // added only when supported, matching the DrawImageLayered path in RePaint.
                CreateParams ps = base.CreateParams;
                // WS_POPUP
                ps.Style |= unchecked((int)0x80000000);
                // WS_EX_NOACTIVATE | WS_EX_LAYERED
                ps.ExStyle |= 0x08000000 | (SupportsLayered ? 0x00080000 : 0);
                return ps;
            }
        }

        /// <summary>
        /// Before the handle exists the request is only remembered in _needRePaint; afterwards it
        /// goes through the 50 ms batching subject.
        /// </summary>
        public override void Refresh()
        {
            if (!IsHandleCreated)
            {
                _needRePaint = true;
            }
            else
            {
                _rePaintSubject.OnNext(true);
            }

            base.Refresh();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Cancelling first ends the subscriptions before the subject completes and the
                // designer components are disposed.
                _cancelSubscribe.Cancel();
                _rePaintSubject.OnCompleted();

                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            // 禁用时鼠标穿透 (WM_NCHITTEST -> HTTRANSPARENT)
            if (m.Msg == NativeMethods.WindowMessages.WM_NCHITTEST && !Enabled)
            {
                // HTTRANSPARENT makes hit-testing fall through to the window below, so a disabled
                // shadow never catches the mouse.
                m.Result = new IntPtr(-1);
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            // Replays a Refresh that came in before the handle was created.
            if (_needRePaint)
            {
                Refresh();
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            // Handlers are hooked before Initialize so that later size, move, visibility and close
            // events of the parent and its form keep the shadow in step.
            ParentControl.SizeChanged += ParentControlOnSizeChanged;
            ParentControl.LocationChanged += ParentControlOnLocationChanged;
            ParentControl.VisibleChanged += ParentControlOnVisibleChanged;
            Owner.LocationChanged += OwnerFormOnLocationChanged;
            Owner.FormClosed += OwnerFormOnFormClosed;

            Initialize();

            base.OnLoad(e);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Unhooking is skipped when the parent control or owner is already disposed or
            // disposing.
            if (!ParentControl.IsDisposed && !ParentControl.Disposing)
            {
                ParentControl.SizeChanged -= ParentControlOnSizeChanged;
                ParentControl.LocationChanged -= ParentControlOnLocationChanged;
                ParentControl.VisibleChanged -= ParentControlOnVisibleChanged;
            }
            if (Owner != null && !Owner.IsDisposed && !Owner.Disposing)
            {
                Owner.LocationChanged -= OwnerFormOnLocationChanged;
                Owner.FormClosed -= OwnerFormOnFormClosed;
            }
            
            base.OnFormClosed(e);
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            // 还原绘制
            ResumeRePaint();
        }

        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);

            // 刷新窗口样式
            UpdateStyles();

            // refresh
            Refresh();
        }

        /// <summary>
        /// Resizes the shadow to follow the parent control; SWP_NOMOVE keeps the current top-left,
        /// so position is left to the location handlers and the poll.
        /// </summary>
        private void ParentControlOnSizeChanged(object sender, EventArgs args)
        {
            // While this window is hidden, size changes are ignored.
            if (IsDisposed || Disposing || !Visible)
                return;

            var control = sender as Control;
            if (control != null)
            {
                Form parent = control.FindForm();
                if (parent != null && parent.Visible)
                {
                    var resize = new NativeMethods.RECT();
                    NativeMethods.GetWindowRect(control.Handle, ref resize);
                    // For a control wider than OriginalSize's ratio, e.g. original 1600x900 (1.78)
                    // and control 1000x500 (2.0), width is (500*1.78 - 1000)/2 = -55, so the
                    // shadow shrinks 55 px per side horizontally; otherwise e.g. 800x600 gives
                    // (800/1.78 - 600)/2 = -75 vertically.
                    if (!OriginalSize.IsEmpty)
                    {
                        double orignalratio = 1.0 * OriginalSize.Width / OriginalSize.Height;
                        double presentratio = 1.0 * resize.Width / resize.Height;
                        if (presentratio > orignalratio)
                        {
                            BlackSides = new Size((int) ((resize.Height*orignalratio - resize.Width)/2), 0);
                        }
                        else
                        {
                            BlackSides = new Size(0, (int) ((resize.Width/orignalratio - resize.Height)/2));
                        }
                    }

                    // The control's screen rectangle grows by ShadowThickness on every side, then
                    // by BlackSides, which is zero or negative from the ratio step above.
                    Rectangle rect = resize;
                    rect.Inflate(ShadowThickness, ShadowThickness);
                    rect.Inflate(BlackSides.Width, BlackSides.Height);

                    NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                               0,
                                               0,
                                               rect.Width,
                                               rect.Height,
                                               NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOMOVE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                               NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW);
                    Refresh();
                    
                    return;
                }
            }

            // Reached when the sender is not a control or its form is missing or hidden.
            Hide();
        }

        /// <summary>
        /// Moves the shadow with the parent control and keeps its size through SWP_NOSIZE, using
        /// the same inflate steps as the size handler but without recomputing BlackSides.
        /// </summary>
        private void ParentControlOnLocationChanged(object sender, EventArgs args)
        {
            if (IsDisposed || Disposing || !Visible)
                return;

            var control = sender as Control;
            if (control != null)
            {
                Form parent = control.FindForm();
                if (parent != null && parent.Visible)
                {
                    var location = new NativeMethods.RECT();
                    NativeMethods.GetWindowRect(control.Handle, ref location);

                    Rectangle rect = location;
                    rect.Inflate(ShadowThickness, ShadowThickness);
                    rect.Inflate(BlackSides.Width, BlackSides.Height);

                    NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                               rect.Left,
                                               rect.Top,
                                               0,
                                               0,
                                               NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOSIZE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                               NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW);
                    return;
                }
            }

            Hide();
        }

        /// <summary>
        /// Because it returns while this window is hidden, this handler can only carry a hide of
        /// the parent control through, never a show.
        /// </summary>
        private void ParentControlOnVisibleChanged(object sender, EventArgs args)
        {
            if (IsDisposed || Disposing || !Visible)
                return;

            var control = sender as Control;
            if (control != null)
            {
                Visible = control.Visible;
            }
        }

        /// <summary>
        /// The owner form moving does not move ParentControl inside it, so the shadow rectangle is
        /// read from ParentControl's own screen rectangle rather than from the sender.
        /// </summary>
        private void OwnerFormOnLocationChanged(object sender, EventArgs args)
        {
            if (IsDisposed || Disposing || !Visible)
                return;

            if (sender is Control)
            {
                Form parent = (sender as Control).FindForm();
                if (parent != null && parent.Visible)
                {
                    var location = new NativeMethods.RECT();
                    NativeMethods.GetWindowRect(ParentControl.Handle, ref location);

                    Rectangle rect = location;
                    rect.Inflate(ShadowThickness, ShadowThickness);
                    rect.Inflate(BlackSides.Width, BlackSides.Height);

                    NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                               rect.Left,
                                               rect.Top,
                                               0,
                                               0,
                                               NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOSIZE |
                                               NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                               NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW);
                    return;
                }
            }

            Hide();
        }

        /// <summary>
        /// Closing the owner form closes the shadow too, which runs OnFormClosed and unhooks the
        /// handlers.
        /// </summary>
        private void OwnerFormOnFormClosed(object sender, FormClosedEventArgs args)
        {
            Close();
        }

        /// <summary>
        /// Called from OnLoad and from the OriginalSize setter when a handle exists; it places and
        /// sizes the window once, then starts a poll that keeps tracking the control.
        /// </summary>
        private void Initialize()
        {
            Form parent = ParentControl.FindForm();
            // When the parent form is missing or hidden, the placement is skipped but Invalidate
            // and the poll still run.
            if (parent != null && parent.Visible && !this.IsDisposed && !this.Disposing)
            {
                var resize = new NativeMethods.RECT();
                NativeMethods.GetWindowRect(ParentControl.Handle, ref resize);

                if (!OriginalSize.IsEmpty)
                {
                    double orignalratio = 1.0*OriginalSize.Width/OriginalSize.Height;
                    double presentratio = 1.0*resize.Width/resize.Height;
                    if (presentratio > orignalratio)
                    {
                        BlackSides = new Size((int) ((resize.Height*orignalratio - resize.Width)/2), 0);
                    }
                    else
                    {
                        BlackSides = new Size(0, (int) ((resize.Width/orignalratio - resize.Height)/2));
                    }
                }

                Rectangle rect = resize;
                rect.Inflate(ShadowThickness, ShadowThickness);
                rect.Inflate(BlackSides.Width, BlackSides.Height);

                NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                           rect.Left,
                                           rect.Top,
                                           rect.Width,
                                           rect.Height,
                                           NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                           NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                           NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW);
                Refresh();
            }

            // Each call starts its own polling subscription; all of them end when Dispose cancels
            // _cancelSubscribe.
            Invalidate();

            // Every 50 ms the target rectangle is read again, so the shadow also follows moves
            // that raise no event this class listens to.
            Observable.Interval(TimeSpan.FromMilliseconds(50))
                      .ObserveOn(new ControlSchedulerEx(this))
                      .Select(i =>
                          {
                              // Rectangle.Empty stands for "hide", both when the shadow is already
                              // hidden and when the parent form is gone or invisible.
                              if (!Visible)
                                  return Rectangle.Empty;

                              Form parentform = ParentControl.FindForm();
                              if (parentform == null  || !parentform.Visible)
                                  return Rectangle.Empty;

                              var location = new NativeMethods.RECT();
                              NativeMethods.GetWindowRect(ParentControl.Handle, ref location);
                              Rectangle rect = location;
                              rect.Inflate(ShadowThickness, ShadowThickness);
                              rect.Inflate(BlackSides.Width, BlackSides.Height);
                              // DistinctUntilChanged below drops ticks whose rectangle matches the
                              // last one, so SetWindowPos runs only when the target changes and a
                              // run of Empty values hides once.
                              return rect;
                          })
                      .DistinctUntilChanged()
                      .SubscribeOn(new ControlSchedulerEx(this))
                      .Subscribe(rect =>
                          {
                              if (rect.IsEmpty)
                              {
                                  Hide();
                                  return;
                              }

                              // Only the position is applied here; SWP_NOSIZE and the lack of
                              // SWP_SHOWWINDOW leave size and visibility as they are.
                              NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                                         rect.Left,
                                                         rect.Top,
                                                         0,
                                                         0,
                                                         NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                                         NativeMethods.SetWindowPosFlags.SWP_NOSIZE |
                                                         NativeMethods.SetWindowPosFlags.SWP_NOZORDER);
                          }, _cancelSubscribe.Token);
        }

        /// <summary>
        /// While set, RePaint records the request in _rePaint instead of drawing.
        /// </summary>
        protected void SuspendRePaint()
        {
            _rePainting = true;
        }

        /// <summary>
        /// Runs any paint that was skipped during suspension by calling Refresh, which again passes
        /// through the batching subject.
        /// </summary>
        protected void ResumeRePaint()
        {
            _rePainting = false;
            if (_rePaint)
            {
                _rePaint = false;
                Refresh();
            }
        }

        /// <summary>
        /// Renders the shadow into an ARGB bitmap the size of the client area, then hands it to the
        /// window either as a layered image or as a background image.
        /// </summary>
        protected void RePaint()
        {
            if (Disposing || IsDisposed)
                return;

            if (!IsHandleCreated)
            {
                _needRePaint = true;
                return;
            }
            // Once a handle exists, a pending early request is satisfied by this paint, so the
            // flag is cleared.
            if (_needRePaint)
            {
                _needRePaint = false;
            }
            if (_rePainting)
            {
                _rePaint = true;
                return;
            }
            RectangleF rc = ClientRectangle;
            RectangleF rcShadow = rc;
            // The inner rectangle is the client rectangle shrunk by the DPI-scaled thickness, so
            // the painted ring is ShadowThickness wide.
            rcShadow.Inflate(DpiEx.GetScaledSize(-ShadowThickness, -ShadowThickness));
            using (var bmp = new Bitmap(ClientRectangle.Width, ClientRectangle.Height, PixelFormat.Format32bppArgb))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    PerformPaint(g, rc, rcShadow, DpiEx.ScaleX, DpiEx.ScaleY);
                }
                if (SupportsLayered)
                {
                    Handle.DrawImageLayered(bmp);
                }
                else
                {
                    // The bitmap is disposed when the using block ends, so a clone is kept as the
                    // background image.
                    BackgroundImage = bmp.Clone() as Image;
                }
            }
        }

        /// <summary>
        /// Fills only the ring between the outer and inner rounded paths, with a gradient from
        /// transparent at the outer edge to BackColor inward.
        /// </summary>
        protected virtual void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner, float scaleX = 1, float scaleY = 1)
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;
            // 减小锯齿
            if (!Owner.TransparencyKey.IsEmpty || DpiEx.Scaled)
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
            }

            using (var pathOuter = rcOuter.CreateRoundPath(ArcRadiusOuter, scaleX, scaleY))
            {
                using (var pathInner = rcInner.CreateRoundPath(ArcRadiusInner, scaleX, scaleY))
                {
                    using (var region = new Region(pathOuter))
                    {
                        // Excluding the inner path leaves a ring, so the area behind the parent
                        // control is never painted.
                        region.Exclude(pathInner);

                        // FocusScales keeps the solid colour over all but the outer band, e.g.
                        // thickness 6 on a 300 px wide window gives 1 - 12/300 = 0.96; position 0
                        // of the blend is the path boundary and 1.0 the centre.
                        using (var brush = new PathGradientBrush(pathOuter) {
                                                                                CenterPoint = new PointF(ClientRectangle.Width/2f, ClientRectangle.Height/2f),
                                                                                FocusScales = new PointF(1 - 2.0f*ShadowThickness/Width, 1 - 2.0f*ShadowThickness/Height),
                                                                                InterpolationColors = new ColorBlend {
                                                                                    Positions = new[] {0.0f, 1.0f},
                                                                                    Colors = new[] {Color.FromArgb(0, this.BackColor), this.BackColor}
                                                                                }
                                                                            })
                        {
                            g.FillRegion(brush, region);
                        }
                    }
                }
            }
        }

        #region Implements INotifyPropertyChanging & INotifyPropertyChanged

        public event PropertyChangingEventHandler PropertyChanging;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns false and raises nothing when the value is unchanged; otherwise raises
        /// PropertyChanging, stores the value, raises PropertyChanged and returns true.
        /// </summary>
        protected virtual bool SetProperty<T>(ref T storage, T value, Expression<Func<T>> propertyExpression)
        {
            if (Equals(storage, value))
            {
                return false;
            }

            OnPropertyChanging(propertyExpression.ExtractPropertyName());
            storage = value;
            OnPropertyChanged(propertyExpression.ExtractPropertyName());

            return true;
        }

        public void OnPropertyChanging(string propertyName)
        {
            PropertyChanging.Raise(this, new PropertyChangingEventArgs(propertyName));
        }

        public void OnPropertyChanging<T>(Expression<Func<T>> propertyExpression)
        {
            OnPropertyChanging(propertyExpression.ExtractPropertyName());
        }

        protected void OnPropertyChanged<T>(Expression<Func<T>> propertyExpression)
        {
            OnPropertyChanged(propertyExpression.ExtractPropertyName());
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged.Raise(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion Implements INotifyPropertyChanging & INotifyPropertyChanged
    }
}
