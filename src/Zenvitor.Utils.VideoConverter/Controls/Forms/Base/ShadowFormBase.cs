/*
 * Draws a soft drop shadow around an owner form in a separate borderless window that never takes
 * activation and lets mouse input fall through. The form follows its owner through the Shown,
 * SizeChanged, LocationChanged and VisibleChanged handlers. Once a large enough owner is first
 * shown, it also replaces the owner's window procedure so that minimizing the owner hides the
 * shadow. Refresh pushes repaint requests into a subject that collapses each 30 ms burst into one
 * repaint. RePaint renders the shadow ring and any background image into an ARGB bitmap and shows
 * it as a layered window, or otherwise as a colour-keyed background image.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Resources;
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Linq.Expressions;
using System.Reactive.Subjects;
using System.Reactive.Linq;
using System.Threading;
using NativeMethods = Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.Base
{
    public class ShadowFormBase : Form, INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// True only when the constructor received an owner; OnShown uses it to align with that
        /// owner.
        /// </summary>
        private readonly bool _boundedOwner;
        /// <summary>
        /// Keeps the delegate passed to SetWindowLong referenced for the form's lifetime, so the
        /// garbage collector cannot reclaim it while the owner's window procedure still points at
        /// it.
        /// </summary>
        private readonly NativeMethods.WndProc _ownerWindowProc;
        private readonly CancellationTokenSource _cancelSubscribe;
        /// <summary>
        /// Refresh pushes true here, and the pipeline built in the constructor turns bursts of
        /// pushes into single repaints.
        /// </summary>
        private readonly ISubject<bool> _rePaintSubject;

        /// <summary>
        /// User-set image drawn inside the shadow. It is separate from base.BackgroundImage, which
        /// holds the rendered frame when layered windows are unavailable.
        /// </summary>
        private Image _backgroundImage;
        private Color _maskColor;
        /// <summary>
        /// The owner's previous window procedure, kept to forward messages and to restore on
        /// dispose; zero means the owner has not been subclassed.
        /// </summary>
        private IntPtr _oldWndProcOwner;
        /// <summary>
        /// Until this is set, owner size, location and visibility changes only hide the shadow, and
        /// the repaint pipeline drops requests.
        /// </summary>
        private volatile bool _ownerShown;
        private volatile bool _initialized;
        /// <summary>
        /// _rePaint records a request made while suspended, _rePainting is the suspension flag, and
        /// _needRePaint records a request made before the handle existed.
        /// </summary>
        private volatile bool _rePaint;
        private volatile bool _rePainting;
        private volatile bool _needRePaint;
        private IContainer components;
        #endregion
        #region Constructors

        static ShadowFormBase()
        {

            // Evaluated once for the type; a null version means layered windows are unavailable,
            // and the form falls back to a transparency key and a background image.
            SupportsLayered = OSFeature.Feature.GetVersionPresent(OSFeature.LayeredWindows) != null;
        }

        public ShadowFormBase()
            : this(null)
        {
        }
        public readonly Size DefaultMinimumRestoreSize = new Size(160, 50);
        public ShadowFormBase(Form ownerForm, bool ownerShown = false)
        {
            Owner = ownerForm;
            _ownerShown = ownerShown;
            _ownerWindowProc = OwnerWindowProc;
            _cancelSubscribe = new CancellationTokenSource();
            _rePaintSubject = new Subject<bool>();
            // Window cuts the request stream into 30 ms slices, LastOrDefaultAsync reduces each
            // slice to its last value (false when the slice is empty), and Switch flattens the
            // results. Only true values arriving after the owner was shown reach the handler,
            // which runs on a ControlSchedulerEx built for this form.
            _rePaintSubject.Window(TimeSpan.FromMilliseconds(30))
                .Select(observable => observable.LastOrDefaultAsync())
                .Switch()
                .Where(doit => doit && _ownerShown)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(doit => {
                    // The owner is refreshed before and after the repaint. base.Refresh is used
                    // instead of Refresh, because the override would push another request into the
                    // subject and start the cycle again.
                    if (Owner != null)
                        Owner.Refresh();
                    RePaint();
                    base.Refresh();
                    if (Owner != null)
                        Owner.Refresh();
                }, _cancelSubscribe.Token);

            CornerRadius = new ArcRadius(6);
            CornerRadiusAdjust = new ArcRadius(3);
            ShadowThickness = 6;
            ShadowColor = Color.FromArgb(64, Color.Black);
            Visible = false;

            InitializeComponent();

            // Without layered windows, pixels matching BackColor become transparent through the
            // transparency key, and the rendered frame is stretched as the background.
            if (!SupportsLayered)
            {
                BackgroundImageLayout = ImageLayout.Stretch; TransparencyKey = BackColor;
            }
            Font = Fonts.Font12;


            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);

            // Owner events are attached only when there is an owner, and TopMost is copied from it
            // at construction.
            if (Owner != null){
                TopMost = Owner.TopMost;
                
                Owner.Shown += OwnerOnShown;
                Owner.SizeChanged += OwnerOnSizeChanged;
                Owner.LocationChanged += OwnerOnLocationChanged;
                Owner.VisibleChanged += OwnerOnVisibleChanged;
                _boundedOwner = true;
            } 
            
        }
        #endregion
        #region Properties
        public static bool SupportsLayered { get; private set; }

        protected bool FixedBounds { get; set; }

        [DefaultValue(false)]
        public bool ManuallySetVisible { get; set; }

        public ArcRadiusF CornerRadius { get; set; }

        public ArcRadiusF CornerRadiusAdjust { get; set; }

        public int ShadowThickness { get; set; }

        public Color ShadowColor { get; set; }

        private ArcRadiusF ArcRadiusInner
        {
            get { return CornerRadius; }
        }

        private ArcRadiusF ArcRadiusOuter
        {
            // The outer corner radius grows with the shadow band. With the defaults (radius 6,
            // thickness 6, adjust 3) at a scale of 1, each outer corner is 6 + 6 + 3 = 15.
            get { return new ArcRadiusF(CornerRadius.LeftTop + (ShadowThickness / DpiEx.ScaleX) + CornerRadiusAdjust.LeftTop,
                                        CornerRadius.RightTop + (ShadowThickness / DpiEx.ScaleX) + CornerRadiusAdjust.RightTop,
                                        CornerRadius.LeftBottom + (ShadowThickness / DpiEx.ScaleX) + CornerRadiusAdjust.LeftBottom,
                                        CornerRadius.RightBottom + (ShadowThickness / DpiEx.ScaleX) + CornerRadiusAdjust.RightBottom)
                ; }
        }

        /// <summary>
        /// 遮罩颜色
        /// </summary>
        public Color MaskColor
        {
            get { return this._maskColor; }
            // A repaint is triggered only when the colour actually changes.
            set { 
                Color old = this._maskColor;
                this._maskColor = value;
                if (old != value)
                    this.Refresh();
            }
        }
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(AutoScaleMode.Dpi)]
        [Category("Layout")]
        public new AutoScaleMode AutoScaleMode
        {
            get { return base.AutoScaleMode; }
            set { base.AutoScaleMode = value; }
        }
        protected override bool ShowWithoutActivation
        {
            get { return true; }
        }
        protected override CreateParams CreateParams
        {
            get
            {
                // Together with the HT_TRANSPARENT result in WndProc, these styles let mouse input
                // reach the windows underneath and keep the shadow from being activated. The
                // layered bit is added only when SupportsLayered is true.
                CreateParams createParams = base.CreateParams;

                // WS_POPUP
                createParams.Style |= unchecked((int)0x80000000);

                // WS_EX_NOACTIVATE | WS_EX_TRANSPARENT | WS_EX_LAYERED
                createParams.ExStyle |= 0x08000000 | 0x00000020 |
                                        (SupportsLayered ? 0x00080000 : 0);

                return createParams;
            }
        }

        public override Image BackgroundImage
        {
            get { return _backgroundImage;}
            set
            {
                // The form takes ownership of assigned images. Replacing an image disposes the
                // previous one, and assigning the same reference does nothing.
                if (!ReferenceEquals(_backgroundImage, value))
                {
                    if (_backgroundImage != null)
                    {
                        _backgroundImage.Dispose();
                    }
                    _backgroundImage = value;
                    Refresh();
                }

            }
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            // Detaching from the owner and restoring its original window procedure happen only
            // while the owner is alive, and the restore also needs its handle. Managed cleanup
            // then stops the repaint pipeline by cancelling the subscription and completing the
            // subject.
            if (Owner != null && !Owner.IsDisposed && !Owner.Disposing)
            {
                Owner.Shown -= OwnerOnShown;
                Owner.SizeChanged -= OwnerOnSizeChanged;
                Owner.LocationChanged -= OwnerOnLocationChanged;
                
                Owner.VisibleChanged -= OwnerOnVisibleChanged;

                if (_oldWndProcOwner != IntPtr.Zero && Owner.IsHandleCreated)
                {
                    NativeMethods.SetWindowLong(new HandleRef(Owner, Owner.Handle), NativeMethods.WindowLongs.GWL_WNDPROC,
                        (NativeMethods.WndProc)Marshal.GetDelegateForFunctionPointer(_oldWndProcOwner, typeof(NativeMethods.WndProc)));
                    _oldWndProcOwner = IntPtr.Zero;
                }
            }
            
            if (disposing)
            {
                _cancelSubscribe.Cancel();
                _rePaintSubject.OnCompleted();
                if (components != null)
                {
                    components.Dispose();
                }
            }
            
            base.Dispose(disposing);
        }

        #region Event Handlers
        private IntPtr OwnerWindowProc(
            IntPtr hWnd,
            int msg,
            IntPtr wParam,
            IntPtr lParam)
        {

            // A minimize system command hides the shadow through InvokeIfRequired. Every message,
            // including that one, is then passed on to the owner's previous procedure.
            switch (msg)
            {
                case (int)WindowMessage.WM_SYSCOMMAND:
                    if (wParam.ToInt32() == 0xF020)//MINIMIZE
                        this.InvokeIfRequired(new Action(Hide));

                    break;
            }

            return NativeMethods.CallWindowProc(_oldWndProcOwner, hWnd, msg, wParam, lParam);
        }
        private void OwnerOnVisibleChanged(object sender, EventArgs eventArgs)
        {
            if (this.IsDisposed || this.Disposing) return;
           
            var owner = sender as Form;
            // After the owner is first shown, the shadow stays visible only while the owner is
            // visible and in the normal window state.
            if (owner != null && _ownerShown)
                this.Visible = owner.Visible && owner.WindowState == FormWindowState.Normal;
        }
        private void OwnerOnShown(object sender, EventArgs eventArgs)
        {
            if (IsDisposed || Disposing) return;
            var owner = sender as Form;
            if (owner != null)
            {
                // The owner qualifies when either its width or its height exceeds the 160 x 50
                // minimum. For example, 100 x 300 passes because of its height; smaller owners
                // keep the shadow hidden.
                if (owner.Width > DefaultMinimumRestoreSize.Width || owner.Height > DefaultMinimumRestoreSize.Height)
                {
                    // Subclassing happens only once, on the first Shown where the owner qualifies.
                    if (_oldWndProcOwner == IntPtr.Zero)
                        _oldWndProcOwner = NativeMethods.SetWindowLong(new HandleRef(owner, owner.Handle), NativeMethods.WindowLongs.GWL_WNDPROC, _ownerWindowProc);

                    if (!FixedBounds)
                    {
                        // In the normal state the shadow extends the owner by ShadowThickness on
                        // each side: owner (100, 100, 400 x 300) with thickness 6 gives (94, 94,
                        // 412 x 312). Maximized bounds shrink by the size frame, and minimized
                        // bounds are used unchanged.
                        Rectangle bounds = owner.Bounds;
                        if (owner.WindowState == FormWindowState.Normal)
                        {
                            bounds.Inflate(ShadowThickness, ShadowThickness);
                        }
                        else if (owner.WindowState == FormWindowState.Maximized)
                        {
                            bounds.Inflate(0 - NativeMethods.SizeframeX,
                                      0 - NativeMethods.SizeframeY);
                        }
                        // Position and size are set in one call without changing Z order or
                        // activation. The window is shown only if the owner is visible and either
                        // ManuallySetVisible is set or the owner is in the normal state; otherwise
                        // it is hidden.
                        NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                                                    bounds.Left, bounds.Top,
                                                    bounds.Width, bounds.Height,
                                                    NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                                    NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                                    (owner.Visible && (ManuallySetVisible || owner.WindowState == FormWindowState.Normal) ?
                                                    NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW : NativeMethods.SetWindowPosFlags.SWP_HIDEWINDOW));
                    }
                    _ownerShown = true;

                    Refresh();
                    
                }
                else
                {
                    Hide();
                    // The form is marked shown even for a too-small owner, so later size changes
                    // can bring the shadow back.
                    _ownerShown = true;
                }

            }
            else
            {
                Hide();
            }
        }

        private void OwnerOnSizeChanged(object sender, EventArgs eventArgs)
        {
            if (IsDisposed || Disposing) return;
            var owner = sender as Form;
            if (owner != null && _ownerShown)
            {
                if (owner.Width > DefaultMinimumRestoreSize.Width || owner.Height > DefaultMinimumRestoreSize.Height)
                {
                    if (!FixedBounds)
                    {
                        Rectangle bounds = owner.Bounds;
                        if (owner.WindowState == FormWindowState.Normal)
                        {
                            bounds.Inflate(ShadowThickness, ShadowThickness);
                        }
                        else if (owner.WindowState == FormWindowState.Maximized)
                        {
                            bounds.Inflate(0 - NativeMethods.SizeframeX,
                                      0 - NativeMethods.SizeframeY);
                        }
                        // Applies the same bounds rule as on Shown, but only the size is set here
                        // because LocationChanged handles moves. The Refresh that follows is
                        // needed because the rendered bitmap must match the new size.
                        NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef, 0, 0, bounds.Width, bounds.Height,
                                                NativeMethods.SetWindowPosFlags.SWP_NOMOVE |
                                                NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                                NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                                (owner.Visible && (ManuallySetVisible || owner.WindowState == FormWindowState.Normal) ?
                                                NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW : NativeMethods.SetWindowPosFlags.SWP_HIDEWINDOW)
                                                );
                    }

                    Refresh();
                }
                else
                {
                    Hide();
                }
            }
            else
            {
                Hide();
            }
        }

        private void OwnerOnLocationChanged(object sender, EventArgs eventArgs)
        {
            if (IsDisposed || Disposing) return;
            var owner = sender as Form;
            if (owner != null && _ownerShown)
            {
                if (owner.Width > DefaultMinimumRestoreSize.Width || owner.Height > DefaultMinimumRestoreSize.Height)
                {
                    if (!FixedBounds)
                    {
                        Point point = owner.Location;
                        if (owner.WindowState == FormWindowState.Normal)
                        {
                            // These offsets mirror the Inflate used for the size (-ShadowThickness
                            // when normal, +size frame when maximized), so position and size
                            // describe the same rectangle.
                            point.Offset(0 - ShadowThickness, 0 - ShadowThickness);
                        }
                        else if (owner.WindowState == FormWindowState.Maximized)
                        {
                            point.Offset(NativeMethods.SizeframeX, NativeMethods.SizeframeY);
                        }
                        NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef, point.X, point.Y, 0, 0,
                                                NativeMethods.SetWindowPosFlags.SWP_NOSIZE |
                                                NativeMethods.SetWindowPosFlags.SWP_NOZORDER |
                                                NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE |
                                                (owner.Visible && (ManuallySetVisible || owner.WindowState == FormWindowState.Normal) ?
                                                NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW 
                                                : NativeMethods.SetWindowPosFlags.SWP_HIDEWINDOW)
                                                );  
                    }
                }
                else
                {
                    Hide();
                }
            }
            else
            {
                Hide();
            }
        }
        #endregion
        #region Overriden Methods
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // Aligns the window with the owner as soon as it appears, and triggers the first paint
            // if RePaint has never completed.
            if (_boundedOwner)
                OwnerOnLocationChanged(Owner, EventArgs.Empty);

            if (!_initialized)
            {
                Refresh();
            }
        }

        protected override void WndProc(ref Message m)
        {
            // The message is processed normally first; only the hit-test result is replaced, so
            // clicks fall through to the windows below.
            base.WndProc(ref m);
            if (m.Msg != (int)WindowMessage.WM_NCHITTEST) return;
          
            m.Result = (IntPtr)NativeMethods.HT_TRANSPARENT;
        }


        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            // Replays a repaint that was requested before a handle existed.
            if (_needRePaint)
                this.Refresh();
        }
        public override void Refresh()
        {
            // Before a handle exists, the request is only recorded for OnHandleCreated; otherwise
            // it goes through the throttled subject.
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
        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
           
            // UpdateStyles reapplies CreateParams so the window styles are set again after Enabled
            // changes, and a repaint follows.
            this.UpdateStyles();
            Refresh();
            
        }
        #endregion
        #region Painting
        protected virtual void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner, float scaleX = 1f, float scaleY = 1f)
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (DpiEx.Scaled)
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
            }
            using (GraphicsPath pathOuter = GraphicsExt.CreateRoundPath(rcOuter, ArcRadiusOuter, DpiEx.ScaleX, DpiEx.ScaleY))
            using (GraphicsPath pathInner = GraphicsExt.CreateRoundPath(rcInner, ArcRadiusInner, DpiEx.ScaleX, DpiEx.ScaleY))
            {
                using (Region rgn = new Region(pathOuter))
                {
                    rgn.Exclude(pathInner);
                    // Interpolation position 0 is the outer boundary and 1 is the centre, so the
                    // colour fades from transparent at the edge to ShadowColor. FocusScales
                    // stretch the full colour over the inner area; for example, a width of 412 and
                    // thickness 6 give 1 - 12/412 ≈ 0.971 horizontally.
                    using (PathGradientBrush brush = new PathGradientBrush(pathOuter)
                        {
                            CenterPoint = new PointF(ClientRectangle.Width / 2f, ClientRectangle.Height / 2f),
                            FocusScales = new PointF(1 - 2f * ShadowThickness / Width, 1 - 2f * ShadowThickness / Height),
                            InterpolationColors = new ColorBlend { Positions = new float[] { 0f, 1f }, Colors = new Color[] { Color.FromArgb(0, ShadowColor), ShadowColor } }
                        })
                    {
                        g.FillRegion(brush, rgn);
                    }
                }
                if (BackgroundImage != null)
                {
                    try
                    {
                        // A clone of the stored image is processed and disposed, which leaves the
                        // stored image intact; any failure while drawing skips the image.
                        using (Image backgroundImage = BackgroundImage.Clone() as Image)
                        using (Image image = backgroundImage.CornerRadiusBorderImage(Size.Ceiling(rcInner.Size), ArcRadiusInner, MaskColor, DpiEx.ScaleX, DpiEx.ScaleY))
                        {
                            if (image != null)
                            {
                                g.DrawImage(image, rcInner);
                            }
                        }
                        
                    }
                    catch
                    {
                    }
                }
                else if (MaskColor != Color.Empty)
                {
                    // Without an image, a non-empty MaskColor fills the inner rounded area
                    // instead.
                    using (var brush = new SolidBrush(MaskColor))
                    {
                        g.FillPath(brush, pathInner);
                    }
                }
                
            }
        }
        #endregion
        #region Public Methods
        public void SuspendRePaint()
        {
            // While suspended, RePaint only records that a repaint is pending; ResumeRePaint then
            // issues a single Refresh if one was requested.
            _rePainting = true;

        }
        public void ResumeRePaint()
        {
            _rePainting = false;
            if (_rePaint)
            {
                _rePaint = false;
                Refresh();
            }
        }
        public void RePaint()
        {
            if (Disposing || IsDisposed)
                return;

            // Before the handle exists, the request is recorded and OnHandleCreated triggers it
            // later.
            if (!IsHandleCreated)
            {
                _needRePaint = true;
                return;
            }

            if (_needRePaint)
                _needRePaint = false;

            if (_rePainting)
            {
                _rePaint = true;
                return;
            }

            RectangleF rcOuter = ClientRectangle;
            var rcInner = rcOuter;
            // The inner rectangle is the client area shrunk by ShadowThickness on each side; for
            // example, 412 x 312 becomes 400 x 300 at (6, 6).
            rcInner.Inflate(0 - ShadowThickness, 0 - ShadowThickness);

            using (Bitmap stageImage = new Bitmap(ClientRectangle.Width, ClientRectangle.Height, PixelFormat.Format32bppArgb))
            {
                using (Graphics g = Graphics.FromImage(stageImage))
                {
                    // When the owner is maximized, the frame is cleared to fully transparent
                    // unless ManuallySetVisible is set.
                    if (Owner != null && Owner.WindowState == FormWindowState.Maximized && !ManuallySetVisible)
                    {
                        g.Clear(Color.Transparent);
                    }
                    else
                    {
                        PerformPaint(g, rcOuter, rcInner, DpiEx.ScaleX, DpiEx.ScaleY); 
                    }
                }
                // With layered windows, the bitmap is passed to DrawImageLayered with 255.
                // Otherwise a copy is set as the base background, because the stage bitmap is
                // disposed at the end of this block.
                if (SupportsLayered)
                {
                    ControlExt.DrawImageLayered(Handle, stageImage, 255);
                }
                else
                {
                    base.BackgroundImage = stageImage.Clone() as Image;
                }
                _initialized = true;
            }
        }
        #endregion
        #region INotifyPropertyChanged 
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged<T>(Expression<Func<T>> propertyExpression)
        {
            // Passes the name that ExtractPropertyName returns for the expression to the string
            // overload.
            OnPropertyChanged(propertyExpression.ExtractPropertyName());
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged.Raise(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
        #region Designer
        private void InitializeComponent()
        {
            SuspendLayout();
            AutoScaleDimensions = new SizeF(192F, 192F);
            AutoScaleMode = AutoScaleMode.Dpi;
            BackgroundImageLayout = ImageLayout.Center;
            ClientSize = new Size(300, 300);
            ControlBox = false;
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.None;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "ShadowFormBase";
            ShowIcon = false;
            ShowInTaskbar = false;
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.Manual;
            Text = "Shadow Chrome";
            ResumeLayout(false);
        }
        #endregion
    }
}
