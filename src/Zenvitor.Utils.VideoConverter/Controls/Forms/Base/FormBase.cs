/*
 * Provides a base window that can act as a borderless, rounded, resizable form: client-area mouse
 * presses and WM_NCHITTEST results are turned into caption and edge hit tests, so dragging and
 * resizing work without a system frame. A drop shadow comes either from the system (DWM or
 * CS_DROPSHADOW) or from a separate ShadowFormBase window. That window gets a bitmap snapshot from
 * a debounced Rx pipeline, which show, resize and state changes feed. Lifecycle order matters: the
 * constructor builds the pipeline, OnHandleCreated loads text and images, OnLoad registers an app
 * bar and creates the shadow, and OnShown opens the pipeline's OnLoaded gate. OnFormClosed
 * unregisters and closes the shadow, and Dispose cancels the subscription. The _hackNcCalcSize
 * flag is shared between the size overrides, WndProc and CreateParams.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.VideoConverter.Resources;
using log4net;
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Linq.Expressions;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using Timer = System.Timers.Timer;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.Base
{
    public class FormBase :
        Form,
        INotifyPropertyChanging,
        INotifyPropertyChanged
    {
        #region Constructors (1)

        /// <summary>
        /// Initializes a new instance of the <see cref="FormBase"/> class.
        /// </summary>
        public FormBase()
        {
            CheckForIllegalCrossThreadCalls = false;
            SynchronizationContext = new SynchronizationContextBase();

            // Width of the resize band on each side. The mouse handlers and WM_NCHITTEST test
            // against it when the form is in Normal state with a sizable border.
            EdgeThickness = new Padding(6);
            // Alpha 128 of 255 gives a half-transparent black. ShowDialog puts it on the owner's
            // shadow while this form is shown modally over that owner.
            DialogOwnerShadowMaskColor = Color.FromArgb(128, Color.Black);

            // Cancelled in Dispose to end the repaint subscription below.
            _cancelSubscribe   = new CancellationTokenSource();
            _rePaintShadowSubject = new Subject<bool>();
            // Requests are grouped into 30 ms windows, and each window is reduced to its last
            // value (false if the window was empty). Values are dropped until OnLoaded is true,
            // then throttled until 240 ms pass with no new value, and the work runs on the UI
            // thread. For example, a resize that calls OnNext every 10 ms for a second produces
            // one repaint, roughly 240 ms after the last request.
            _rePaintShadowSubject.Window(TimeSpan.FromMilliseconds(30))
                .Select(observable => observable.LastOrDefaultAsync())
                .Switch().Where(doit => doit && OnLoaded)
                .Throttle(TimeSpan.FromMilliseconds(240)).ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(
                    doit =>
                    {
                        // Refresh forces a synchronous paint, so DrawToBitmap in SmoothShadow
                        // captures current content. The second Refresh repaints the form after its
                        // snapshot has been handed to the shadow.
                        Refresh();
                        SmoothShadow();
                        Refresh();
                    }, _cancelSubscribe.Token);

            // Font and the styles below are set after InitializeComponent, so they override
            // anything it assigns.
            InitializeComponent();

            Font          = Fonts.Font12;
            ResizeRedraw  = true;
            Icon          = IconHelper.EntryAssemblyIcon;
            // Allows a BackColor with an alpha channel, while keeping background painting enabled.
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        #endregion Constructors
        #region Properties (21)

        /// <summary>
        /// DesignMode alone is false inside constructors and for nested controls, so the designer
        /// host service and the license usage mode are also checked.
        /// </summary>
        protected bool InDesigner => DesignMode || GetService(typeof (IDesignerHost)) != null ||
                                     LicenseManager.UsageMode == LicenseUsageMode.Designtime;

        /// <summary>
        /// Set in OnShown and never reset. Until it is set, the repaint pipeline drops every
        /// request.
        /// </summary>
        protected bool OnLoaded { get; private set; }
        /// <summary>
        /// When true, OnLoad sets up no shadow of either kind, and OnFormClosed skips the shadow
        /// teardown.
        /// </summary>
        protected bool NoShadow { get; set; }
        protected bool NoMouseEvent { get; set; }
        /// <summary>
        /// Only a value of true on a modal form starts the delayed dispose in OnFormClosed. Null
        /// and false both leave disposal to the caller.
        /// </summary>
        protected Boolean? AutoDispose { get; set; }

        public ISynchronizationContext SynchronizationContext { get; private set; }

        /// <summary>
        /// Assigned only in OnLoad, for the BuiltIn shadow type outside the designer. Otherwise it
        /// stays null, which is why every use checks it first.
        /// </summary>
        public ShadowFormBase Shadow { get; private set; }

        [DefaultValue(typeof(Padding), "6,6,6,6")]
        public Padding EdgeThickness { get; set; }

        /// <summary>
        /// When true, OnClosing turns a close request that no handler cancelled into Hide, so the
        /// form stays alive and FormClosed is not raised.
        /// </summary>
        public bool CloseToHide { get; set; }

        /// <summary>
        /// Default radius of 6 on every corner. It is passed to the shadow form and is the basis of
        /// CornerRadiusInner.
        /// </summary>
        protected virtual ArcRadiusF CornerRadius => new ArcRadiusF(6f);

        private ArcRadiusF CornerRadiusInner
        {
            get
            {
                if (!CornerRadius.IsEmpty)
                {
                    // Each corner grows by its own scaled offset: 0.5 left-top, 1.25 right-top,
                    // 1.25 left-bottom, 2 right-bottom, all scaled by the horizontal DPI factor.
                    // At a scale where GetScaledValue leaves values unchanged, the default 6
                    // becomes 6.5, 7.25, 7.25 and 8.
                    return new ArcRadiusF(CornerRadius.LeftTop + 0.5f.GetScaledValue(DpiEx.ScaleXY.X), CornerRadius.RightTop + 1.25f.GetScaledValue(DpiEx.ScaleXY.X),
                        CornerRadius.LeftBottom + 1.25f.GetScaledValue(DpiEx.ScaleXY.X), CornerRadius.RightBottom + 2f.GetScaledValue(DpiEx.ScaleXY.X));
                }
                // With no corner radius, the region built in OnSizeChanged uses an empty radius.
                return ArcRadiusF.Empty;
            }
        }

        /// <summary>
        /// Returns System when layered windows are unsupported, otherwise BuiltIn. Custom is never
        /// returned here. For a subclass that returns Custom, OnLoad creates no shadow, and
        /// OnFormClosed takes its non-System branch.
        /// </summary>
        protected virtual ShadowType UseShadowType
        {
            get
            {
                if (!ShadowFormBase.SupportsLayered)
                {
                    return ShadowType.System;
                }

                return ShadowType.BuiltIn;
            }
        }

        /// <summary>
        /// Set from ABN_FULLSCREENAPP app bar notifications. While true, ShowActivate does not
        /// bring the form forward unless forced.
        /// </summary>
        protected bool IsRunningFullScreenApplication { get; private set; }
        /// <summary>
        /// Captured on WM_GETMINMAXINFO. OnClientSizeChanged compares the current state against it,
        /// and ShowActivate restores it when un-minimizing.
        /// </summary>
        protected FormWindowState LastWindowState { get; private set; }

        protected override CreateParams CreateParams
        {
            get
            {
                const int WS_CLIPSIBLINGS = 0x4000000;
                const int WS_CLIPCHILDREN = 0x2000000;
                const int CS_DROPSHADOW = 0x20000;

                CreateParams createParams = base.CreateParams;
                // Child controls and sibling windows are clipped out of this window's painting.
                createParams.Style |= WS_CLIPCHILDREN | WS_CLIPSIBLINGS; // WinXP 支持 WS_EX_COMPOSITED 造成闪烁

                // CS_DROPSHADOW is used only for a System shadow without Aero. With Aero, OnLoad
                // asks DWM for the shadow instead.
                if (UseShadowType == ShadowType.System)
                {
                    if (!NativeMethods.IsAeroEnabled)
                    {
                        createParams.ClassStyle |= CS_DROPSHADOW; // Windows XP
                    }
                }

                // The base size calculations read CreateParams. While the flag is set, the caption
                // and thick-frame styles are hidden from them, so the computed window size matches
                // the client size of a frameless window.
                if (_hackNcCalcSize)
                {
                    const int WS_CAPTION = 0x00C00000;
                    const int WS_THICKFRAME = 0x00040000;
                    const int WS_EX_DLGMODALFRAME = 0x00000001;

                    createParams.Style &= ~(WS_CAPTION | WS_THICKFRAME);
                    createParams.ExStyle &= ~WS_EX_DLGMODALFRAME;
                }
                return createParams;
            }
        }

        public bool Active
        {
            // Form's non-public Active property is read through reflection; any value other than
            // true, or a missing property (Mono has none), reads as false.
            get { return (PtrActive?.GetValue(this) as bool?) == true; }
            // PtrActive is null when Form has no such property. Setting then fails, and NoActivate
            // wraps this call in a try.
            set { PtrActive.SetValue(this, value); }
        }

        /// <summary>
        /// Hides Form.TopMost so the shadow window's z-order flag follows the form. This only
        /// happens when the property is set through a FormBase-typed reference.
        /// </summary>
        public new bool TopMost
        {
            get { return base.TopMost; }

            set
            {
                base.TopMost = value;

                if (Shadow != null)
                {
                    Shadow.TopMost = value;
                }
            }
        }

        /// <summary>
        /// Passes straight through to the base property. It is redeclared only to hide it from the
        /// property browser and designer serialization.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Advanced), DefaultValue(AutoScaleMode.Dpi), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Category("Layout")]
        public new AutoScaleMode AutoScaleMode
        {
            get { return base.AutoScaleMode; }

            set { base.AutoScaleMode = value; }
        }

        public Color ShadowMaskColor
        {
            // Reads as Color.Empty without a shadow window, and setting it then has no effect.
            get { return Shadow?.MaskColor ?? Color.Empty; }

            set
            {
                if (Shadow != null)
                {
                    Shadow.MaskColor = value;
                }
            }
        }

        public Color DialogOwnerShadowMaskColor { get; set; }
        #endregion Properties

        /// <summary>
        /// Copies the current client area into a 32bpp ARGB bitmap and hands it to the shadow
        /// window as its background.
        /// </summary>
        protected virtual void SmoothShadow()
        {
            if (Shadow != null)
            {
                var rect = ClientRectangle;
                // A zero-sized client area (for example, while minimized) returns early, because
                // Bitmap rejects zero dimensions.
                if (rect.Width <= 0 || rect.Height <= 0)
                {
                    return;
                }
                var bitmap = new Bitmap(rect.Width, rect.Height, PixelFormat.Format32bppArgb);
                DrawToBitmap(bitmap, rect);
                GC.Collect();
                Shadow.BackgroundImage = bitmap;
            }
        }

        #region Event Handlers (26)

        /// <summary>
        /// If the form is disposed without ever being closed, OnFormClosed runs first, so the app
        /// bar is unregistered and the shadow is closed. The _formClosed flag stops this from
        /// running twice.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!_formClosed)
            {
                OnFormClosed(new FormClosedEventArgs(CloseReason.FormOwnerClosing));
            }

            if (disposing)
            {
                // Cancelling first removes the subscription, so a repaint still waiting in
                // Throttle does not run against the disposed form.
                _cancelSubscribe.Cancel();
                _rePaintShadowSubject.OnCompleted();
                // The language event is static and would otherwise keep this form reachable and
                // keep calling LoadText.
                Languages.CurrentLanguageChanged -= OnCurrentLanguageChanged;

                if (components != null)
                {
                    components.Dispose();
                }

                if (Shadow != null)
                {
                    Shadow.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Lets a child control act as the title bar or resize border. A left press is mapped to a
        /// screen point and hit-tested, then WM_NCLBUTTONDOWN is sent so Windows runs its own move
        /// or size loop. Outside Normal state the hit test stays HTCLIENT, and nothing is sent.
        /// </summary>
        public static void OnMouseDownHandler(object sender, MouseEventArgs args)
        {
            if (args.Button == MouseButtons.Left)
            {
                var control = sender as Control;
                if (control != null)
                {
                    var form = control.FindForm() as FormBase;
                    if (form != null)
                    {
                        var point = control.PointToScreen(args.Location);
                        var hitTest = NativeMethods.HitTests.HTCLIENT;
                        if (form.WindowState == FormWindowState.Normal)
                        {
                            if (form.FormBorderStyle == FormBorderStyle.Sizable || form.FormBorderStyle == FormBorderStyle.SizableToolWindow)
                            {
                                hitTest = ControlExt.ScreenPointToHitTest(form, point, form.EdgeThickness.GetScaledPadding());
                            }
                            // Any point not on a resize edge is treated as the caption, so the
                            // press drags the window.
                            if (hitTest == NativeMethods.HitTests.HTCLIENT)
                            {
                                hitTest = NativeMethods.HitTests.HTCAPTION;
                            }
                        }

                        if (hitTest != NativeMethods.HitTests.HTCLIENT)
                        {
                            var lParam = point.X.MakeLParam(point.Y);
                            // The control captured the mouse on the press. That capture is
                            // released so the system loop receives the mouse input.
                            NativeMethods.ReleaseCapture();
                            NativeMethods.SendMessage(new HandleRef(form, form.Handle), NativeMethods.WindowMessages.WM_NCLBUTTONDOWN, (IntPtr)(int)hitTest, lParam);
                            if (hitTest == NativeMethods.HitTests.HTCAPTION)
                            {
                                // The move loop consumes the button release, so a WM_LBUTTONUP is
                                // posted to the control so it does not stay in a pressed state.
                                NativeMethods.PostMessage(control.Handle, NativeMethods.WindowMessages.WM_LBUTTONUP, IntPtr.Zero, lParam);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Repeats the hit test from OnMouseDownHandler to pick the cursor for the point under the
        /// mouse. Outside Normal state it leaves the cursor alone.
        /// </summary>
        public static void OnMouseMoveHandler(object sender, MouseEventArgs args)
        {
            var control = sender as Control;
            if (control != null)
            {
                var form = control.FindForm() as FormBase;
                if (form != null)
                {
                    var hitTest = NativeMethods.HitTests.HTCLIENT;
                    if (form.WindowState == FormWindowState.Normal)
                    {
                        if (form.FormBorderStyle == FormBorderStyle.Sizable || form.FormBorderStyle == FormBorderStyle.SizableToolWindow)
                        {
                            hitTest = ControlExt.ScreenPointToHitTest(form, control.PointToScreen(args.Location), form.EdgeThickness.GetScaledPadding());
                        }

                        if (hitTest == NativeMethods.HitTests.HTCLIENT)
                        {
                            hitTest = NativeMethods.HitTests.HTCAPTION;
                        }
                    }

                    if (hitTest != NativeMethods.HitTests.HTCLIENT)
                    {
                        control.SetCursorFromHitTest(hitTest);
                    }
                }
            }
        }

        /// <summary>
        /// Hook called on every handle creation, before Load.
        /// </summary>
        protected virtual void LoadImages()
        {
        }

        /// <summary>
        /// Hook called on handle creation and again on each CurrentLanguageChanged event.
        /// </summary>
        protected virtual void LoadText()
        {
        }

        /// <summary>
        /// Walks the control tree and attaches the drag and resize handlers. An UpDownBase, a
        /// LinkLabel, or an excluded control or type stops the walk for that whole subtree.
        /// Handlers are added without checking, so each call on the same tree adds another
        /// subscription.
        /// </summary>
        protected virtual void SetMouseHandler(Control control, Control[] excludedControls = null, params Type[] excludedTypes)
        {
            if (control == null)
            {
                return;
            }

            if (!(control is UpDownBase) && !(control is LinkLabel))
            {
                if (excludedControls != null && excludedControls.Contains(control))
                {
                    return;
                }

                if (excludedTypes != null && excludedTypes.Any(type => type.IsInstanceOfType(control)))
                {
                    return;
                }

                // Form derives from ScrollableControl, so passing the form itself also hooks the
                // form. Controls such as Button receive no handlers, although their children are
                // still visited.
                if (control is ScrollableControl || control is Label || control is GroupBox || control is PictureBox)
                {
                    control.MouseDown += OnMouseDownHandler;
                    control.MouseMove += OnMouseMoveHandler;
                }

                control.Controls.OfType<Control>().ForEach(c => SetMouseHandler(c, excludedControls, excludedTypes));
            }
        }

        #endregion Event Handlers

        #region Events (2)

        /// <summary>
        /// The event arguments carry the previous and the new window state.
        /// </summary>
        public event EventHandler<DataChangedEventArgs<FormWindowState, FormWindowState>> WindowStateChanged;

        /// <summary>
        /// Raised from WM_HOTKEY with the hotkey's modifiers and key combined into one Keys value.
        /// </summary>
        public event KeyEventHandler HotKey;

        #endregion Events

        #region Overrides

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            LoadImages();
            LoadText();
            // Removing before adding keeps one subscription when the handle is recreated.
            Languages.CurrentLanguageChanged -= OnCurrentLanguageChanged;
            Languages.CurrentLanguageChanged += OnCurrentLanguageChanged;
        }

        private void OnCurrentLanguageChanged(object sender, EventArgs args)
        {
            LoadText();
        }

        /// <summary>
        /// Registers the app bar and sets up the shadow before base.OnLoad, so Load handlers
        /// already see Shadow assigned.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            RegisterAppBar(true);

            #region Shadow

            if (!NoShadow)
            {
                if (UseShadowType == ShadowType.System)
                {
                    if (NativeMethods.IsAeroEnabled)
                    {
                        // Tell windows we want a shadow
                        var dwmAttribute = NativeMethods.DwmNcRenderingPolicy.DWMNCRP_ENABLED;
                        // Enabling DWM non-client rendering and extending the frame by one pixel
                        // on each side gives a borderless window the DWM shadow.
                        NativeMethods.DwmSetWindowAttribute(new HandleRef(this, Handle), NativeMethods.DwmWindowAttributes.DWMWA_NCRENDERING_POLICY, ref dwmAttribute, sizeof(int));
                        var margins = (NativeMethods.MARGINS)new Padding { Left = 1, Top = 1, Right = 1, Bottom = 1 }; // because aero glass looks ugly at border ,move window shakes when glass changes
                        NativeMethods.DwmExtendFrameIntoClientArea(new HandleRef(this, Handle), ref margins);
                    }
                }
                else if (!InDesigner)
                {
                    // The BuiltIn shadow is a separate window, so none is created in the designer.
                    if (UseShadowType == ShadowType.BuiltIn)
                    {
                        Shadow = new ShadowFormBase(this, false)
                        {
                            TopMost = TopMost,
                            CornerRadius = CornerRadius,
                            ShadowThickness = 6.GetScaledValue(DpiEx.ScaleXY.X)
                        };
                    }
                }
            }
            #endregion Shadow

            base.OnLoad(e);
        }

        protected override void OnShown(EventArgs e)
        {
            // Set before base.OnShown, so repaint requests from Shown handlers pass the pipeline's
            // gate.
            OnLoaded = true;
            base.OnShown(e);
            if (!InDesigner)
            {
                // Re-centers after showing for the two centering start positions. Other start
                // positions keep their location.
                switch (StartPosition)
                {
                    case FormStartPosition.CenterScreen:
                        CenterToScreen();
                        break;

                    case FormStartPosition.CenterParent:
                        CenterToParent();
                        break;
                }
                BringToFront();
                Activate();
                if (UseShadowType == ShadowType.BuiltIn)
                {
                    if (Shadow != null)
                    {
                        // Clears the stale snapshot, then asks the pipeline for a fresh one.
                        Shadow.BackgroundImage = null;
                    }
                    _rePaintShadowSubject.OnNext(true);
                }
            }
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // The base call runs Closing handlers first. The close becomes a hide only if none of
            // them cancelled.
            base.OnClosing(e);
            if (!e.Cancel)
            {
                if (CloseToHide)
                {
                    e.Cancel = true;
                    Hide();
                }
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Marks the form closed, so Dispose does not call this method again.
            _formClosed = true;
            RegisterAppBar(false);
            base.OnFormClosed(e);
            if (!NoShadow)
            {
                if (UseShadowType == ShadowType.System)
                {
                    if (NativeMethods.IsAeroEnabled)
                    {
                        // Zero margins undo the one-pixel frame extension made in OnLoad.
                        var margins = (NativeMethods.MARGINS)Padding.Empty;
                        NativeMethods.DwmExtendFrameIntoClientArea(new HandleRef(this, Handle), ref margins);
                    }
                }
                else
                {
                    Shadow?.Close();
                }
            }

            // A modal form that opted in is disposed later, not inside FormClosed. A one-shot 3000
            // ms timer whose SynchronizingObject is this form raises Elapsed on the form's thread,
            // where both the timer and the form are disposed.
            if (AutoDispose != null && AutoDispose.Value && Modal)
            {
                // http://stackoverflow.com/questions/14219727/c-sharp-net-4-0-winforms-recursion-in-dispose-method-calls
                var timer = new Timer { Interval = 3000, AutoReset = false, Enabled = true }; // for animation 
                timer.SynchronizingObject = this;
                timer.Elapsed += (o, eventArgs) =>
                {
                    using (var tmp = o as Timer)
                    {
                        if (tmp != null)
                        {
                            var frm = tmp.SynchronizingObject as Control;
                            frm?.Dispose();
                        }
                    }
                };
            }
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            // Lays out children for the new size, then clears the stale shadow snapshot and
            // requests a new one.
            PerformLayout();

            if (Shadow != null)
            {
                Shadow.BackgroundImage = null;
            }
            _rePaintShadowSubject.OnNext(true);

            // Make it transparent under edges
            if (TransparencyKey.IsEmpty)
            {
                // The region is managed only when no TransparencyKey is set. Normal state gets the
                // rounded shape, and any other state clears the region so the window is
                // rectangular.
                if (WindowState == FormWindowState.Normal)
                {
                    // The rounded client path is widened by a one-pixel scaled pen and unioned
                    // back in. Widening adds half the pen width on each side, so the region
                    // reaches about half a pixel past the path outline.
                    using (var path = ((RectangleF)ClientRectangle).CreateRoundPath(CornerRadiusInner, DpiEx.ScaleX, DpiEx.ScaleY))
                    {
                        var region = new Region(path);
                        using (var pen = new Pen(Color.White, 1f.GetScaledValue(DpiEx.ScaleXY.X)))
                        {
                            try
                            {
                                path.Widen(pen);
                                region.Union(path);
                            }
                            catch (OutOfMemoryException)
                            {
                                // Mono's GDI+ cannot widen a path; the region then lacks the
                                // outline band.
                            }
                        }
                        Region = region;
                    }
                }
                else
                {
                    Region = null;
                }
            }
        }

        /// <summary>
        /// Detects a window state change by comparing against LastWindowState from
        /// WM_GETMINMAXINFO. A non-modal form that gets minimized is pushed to the bottom and gives
        /// up activation. Any change also refreshes the shadow and raises WindowStateChanged with
        /// the old and new state.
        /// </summary>
        protected override void OnClientSizeChanged(EventArgs e)
        {
            base.OnClientSizeChanged(e);

            var windowState = WindowState;
            if (windowState != LastWindowState)
            {
                if (windowState == FormWindowState.Minimized)
                {
                    if (!Modal)
                    {
                        NoActivate();
                    }
                }
                if (Shadow != null)
                {
                    Shadow.BackgroundImage = null;
                }
                _rePaintShadowSubject.OnNext(true);
                WindowStateChanged.Raise(this, DataChangedEventArgs.Create(LastWindowState, windowState));
            }
        }

        /// <summary>
        /// The flag is set only for the base computation, so CreateParams reports no caption or
        /// thick frame, and the returned window size equals the client size.
        /// </summary>
        protected override Size SizeFromClientSize(Size clientSize)
        {
            _hackNcCalcSize = true;
            var size = base.SizeFromClientSize(clientSize);
            _hackNcCalcSize = false;
            return size;
        }

        /// <summary>
        /// Same flag wrapping as in SizeFromClientSize, so setting ClientSize also treats the
        /// window as frameless.
        /// </summary>
        protected override void SetClientSizeCore(int x, int y)
        {
            _hackNcCalcSize = true;
            base.SetClientSizeCore(x, y);
            _hackNcCalcSize = false;
        }

        // flash fix
        protected override void WndProc(ref Message m)
        {
            const int WM_DPICHANGED = 0x02E0;
            const int WVR_VALIDRECTS = 0x0400;
            const int ABN_POSCHANGED = 0x00000001;
            const int ABN_FULLSCREENAPP = 0x00000002;

            try
            {
                switch (m.Msg)
                {
                    case NativeMethods.WindowMessages.WM_GETMINMAXINFO:
                        // Records the state at this message, before a size change is applied.
                        // OnClientSizeChanged uses it to detect a state change.
                        LastWindowState = WindowState;
                        break;

                    case NativeMethods.WindowMessages.WM_WINDOWPOSCHANGED: // start NCCALCSIZE
                        // The flag stays set while the base handles this message and is cleared
                        // after it returns. Size recomputation triggered here sees the frameless
                        // CreateParams.
                        _hackNcCalcSize = true;
                        break;

                    case NativeMethods.WindowMessages.WM_CREATE:
                        // SWP_DRAWFRAME with no move, size or z-order change sends a fresh
                        // WM_NCCALCSIZE, so the custom non-client sizing applies as soon as the
                        // window exists.
                        NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.NullHandleRef,
                            0, 0, 0, 0,
                            NativeMethods.SetWindowPosFlags.SWP_NOMOVE | NativeMethods.SetWindowPosFlags.SWP_NOSIZE
                            | NativeMethods.SetWindowPosFlags.SWP_NOZORDER | NativeMethods.SetWindowPosFlags.SWP_DRAWFRAME);
                        break;

                    // Returns without calling the base, so the default non-client activation
                    // painting of caption and frame is not done. When deactivating (wParam false),
                    // Result 1 lets the deactivation proceed.
                    case NativeMethods.WindowMessages.WM_NCACTIVATE:
                        var wp = m.WParam;
                        if (!Convert.ToBoolean(wp.ToInt32()))
                        {
                            m.Result = (IntPtr)1; // http://msdn.microsoft.com/en-us/library/windows/desktop/ms632633.aspx
                        }
                        return;

                    // This message never reaches the base, so no non-client area is reserved and
                    // the whole window is client area. When wParam is true and the form is
                    // maximized, the proposed client rectangle is first shrunk.
                    case NativeMethods.WindowMessages.WM_NCCALCSIZE: // start flash
                        wp = m.WParam; // http://stackoverflow.com/questions/934100/owner-drawing-to-remove-the-standard-title-bar-makes-a-form-flicker-white
                        if (Convert.ToBoolean(wp.ToInt32())) // if wParam is TRUE it will need lParam to determine the size and validfilds https://msdn.microsoft.com/en-us/library/windows/desktop/ms632634.aspx#WM_NCCALCSIZE
                        {
                            if (WindowState == FormWindowState.Maximized)
                            {
                                var param = (NativeMethods.NCCALCSIZE_PARAMS)m.GetLParam(typeof(NativeMethods.NCCALCSIZE_PARAMS));
                                var image = (Rectangle)param.rc[0];

                                // reverse process HookFormClientBoundsInNormalState() in Windows Forms that is hook WM_WINDOWPOSCHANGING in order to get correct ClientRectangle
                                if (FormBorderStyle == FormBorderStyle.Sizable || FormBorderStyle == FormBorderStyle.SizableToolWindow)
                                {
                                    // Example with a sizing frame of 8: Inflate(2 - 8, 2 - 8) is
                                    // Inflate(-6, -6), which moves each edge in by 6 and reduces
                                    // width and height by 12. Non-sizable borders move each edge
                                    // in by 2.
                                    image.Inflate(2 - NativeMethods.SizeframeX, 2 - NativeMethods.SizeframeY);
                                }
                                else
                                {
                                    image.Inflate(-2, -2);
                                }
                                param.rc[0] = (NativeMethods.RECT)image;
                                // Writes the changed structure back into the lParam memory. The
                                // last argument is false, so the old contents are not freed first.
                                Marshal.StructureToPtr(param, m.LParam, false);
                            }

                            m.Result = (IntPtr)WVR_VALIDRECTS; // the second and third rectangles of lParam hold the valid destination and source areas
                        }
                        return;

                    case NativeMethods.WindowMessages.WM_DISPLAYCHANGE:
                        // Keeps maximized bounds equal to the current working area after a display
                        // change, so maximizing leaves the taskbar visible.
                        MaximizedBounds = Screen.GetWorkingArea(this);
                        break;

                    // http://msdn.microsoft.com/en-us/library/vstudio/windows/desktop/bb775776.aspx
                    default:
                        // Handles the app bar callback message registered in RegisterAppBar. A
                        // position change refreshes the maximized bounds, and a full-screen
                        // notification updates IsRunningFullScreenApplication.
                        if (m.Msg == WmAppbar)
                        {
                            wp = m.WParam;
                            switch (wp.ToInt32())
                            {
                                case ABN_POSCHANGED:
                                    MaximizedBounds = Screen.GetWorkingArea(this);
                                    break;

                                case ABN_FULLSCREENAPP:
                                    var lp = m.LParam;
                                    IsRunningFullScreenApplication = (lp.ToInt32() == 1); // lParam is TRUE while a full screen application is opening
                                    break;
                            }
                        }
                        break;
                }
                // Default processing runs between the pre-processing above and the post-processing
                // below.
                base.WndProc(ref m);

                switch (m.Msg)
                {
                    case NativeMethods.WindowMessages.WM_WINDOWPOSCHANGED:  // end NCCALCSIZE
                        _hackNcCalcSize = false;
                        break;

                    // Overrides the base hit test for points that reach the form. lParam packs
                    // screen X in its low word and Y in its high word, which the Point(int)
                    // constructor splits. For a 400x300 client area with 6-pixel edges, (3,150)
                    // gives HTLEFT, (398,298) gives HTBOTTOMRIGHT because X ≥ 394 and Y ≥ 294, and
                    // (200,100) gives HTCAPTION, so the whole interior drags the window.
                    case NativeMethods.WindowMessages.WM_NCHITTEST:
                        var lp = m.LParam; // screen coordinates
                        var pClient = PointToClient(new Point(unchecked((int)lp.ToInt64())));
                        var state = WindowState;
                        var borderStyle = FormBorderStyle;
                        if (state == FormWindowState.Normal)
                        {
                            if (borderStyle == FormBorderStyle.Sizable || borderStyle == FormBorderStyle.SizableToolWindow)
                            {
                                var clientSize = ClientSize;
                                var thickness = EdgeThickness;

                                if (pClient.X < thickness.Left)
                                {
                                    if (pClient.Y < thickness.Top)
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTTOPLEFT;
                                    }
                                    else if (pClient.Y >= clientSize.Height - thickness.Bottom)
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTBOTTOMLEFT;
                                    }
                                    else
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTLEFT;
                                    }
                                }
                                else if (pClient.X >= clientSize.Width - thickness.Right)
                                {
                                    if (pClient.Y < thickness.Top)
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTTOPRIGHT;
                                    }
                                    else if (pClient.Y >= clientSize.Height - thickness.Bottom)
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTBOTTOMRIGHT;
                                    }
                                    else
                                    {
                                        m.Result = NativeMethods.NcHitTests.HTRIGHT;
                                    }
                                }
                                else if (pClient.Y < thickness.Top)
                                {
                                    m.Result = NativeMethods.NcHitTests.HTTOP;
                                }
                                else if (pClient.Y >= clientSize.Height - thickness.Bottom)
                                {
                                    m.Result = NativeMethods.NcHitTests.HTBOTTOM;
                                }
                                else
                                {
                                    m.Result = NativeMethods.NcHitTests.HTCAPTION;
                                }
                            }
                        }
                        break;

                    case NativeMethods.WindowMessages.WM_HOTKEY:
                        // Example: loWord 3 (Alt and Control) with virtual key 0x41 gives
                        // Keys.Control | Keys.Alt | Keys.A.
                        var hiWord = m.LParam.HiWord(); // vk
                        var loWord = m.LParam.LoWord(); // modifiers: MOD_ALT = 1, MOD_CONTROL = 2, MOD_SHIFT = 4
                        var modifiers = ((loWord & 2) == 2 ? Keys.Control : Keys.None) |
                                        ((loWord & 4) == 4 ? Keys.Shift : Keys.None) |
                                        ((loWord & 1) == 1 ? Keys.Alt : Keys.None);
                        HotKey.Raise(this, new KeyEventArgs(modifiers | (Keys)hiWord));
                        break;

                    // DPI changes get only the base processing.
                    case WM_DPICHANGED: 
                        break;
                }
            }
            catch (Exception ex)
            {
                // An exception in either stage is logged with the message's text and not rethrown.
                // The message may then be only partly processed, possibly without the base call.
                var argumen = m.ToString();
                AnotarLogger.Error($"{argumen}", ex);
            }
        }

        /// <summary>
        /// Registers (ABM_NEW) or removes (ABM_REMOVE) this window with the shell's app bar list,
        /// naming WmAppbar as the callback message WndProc watches. It does nothing without a live,
        /// undisposed handle, and any failure is logged and swallowed.
        /// </summary>
        private void RegisterAppBar(bool isRegister)
        {
            if (IsHandleCreated && !Disposing && !IsDisposed)
            {
                try
                {
                    var abd = new NativeMethods.APPBARDATA
                    {
                        cbSize = Marshal.SizeOf(typeof(NativeMethods.APPBARDATA)),
                        hWnd = Handle,
                        uCallbackMessage = WmAppbar
                    };
                    NativeMethods.SHAppBarMessage(isRegister ? NativeMethods.ABMsg.ABM_NEW : NativeMethods.ABMsg.ABM_REMOVE, ref abd);
                }
                catch (Exception ex)
                {
                    var argumen = "";
                    AnotarLogger.Error($"{argumen}", ex);
                }
            }
        }

        #endregion Overrides

        #region Methods (15)

        /// <summary>
        /// With no owner, it uses the last open form that is not a shadow window. A FormBase owner
        /// gets DialogOwnerShadowMaskColor for the duration of the dialog. The finally block
        /// restores the owner's mask color and reactivates the owner if it is visible. This method
        /// hides Form.ShowDialog, so calls through a Form reference skip it.
        /// </summary>
        public virtual DialogResult ShowDialog(IWin32Window owner = null)
        {
            owner = owner ??
                    Application.OpenForms.OfType<Form>().LastOrDefault(form => !(form is ShadowFormBase));
            var frm = owner as FormBase;
            if (frm != null)
            {
                var shadowMaskColor = frm.ShadowMaskColor;
                try
                {
                    frm.ShadowMaskColor = DialogOwnerShadowMaskColor;
                    return FormBaseShowDialog(frm);
                }
                finally
                {
                    frm.ShadowMaskColor = shadowMaskColor;
                    if (frm.Visible)
                    {
                        frm.ShowActivate();
                    }
                }
            }
            else
            {
                return FormBaseShowDialog(owner);
            }
        }

        /// <summary>
        /// Calls Form.ShowDialog directly, bypassing the owner lookup and mask handling above.
        /// </summary>
        protected DialogResult FormBaseShowDialog(IWin32Window owner = null)
        {
            return base.ShowDialog(owner);
        }

        /// <summary>
        /// On Shadow not show on unowned forms show own method
        /// </summary>
        /// <param name="owner"></param>
        /// <param name="force"> whether set TopMost manually </param>
        public void ShowActivate(IWin32Window owner = null, bool force = false)
        {
            // A minimized form is restored to the state recorded before minimizing.
            if (WindowState == FormWindowState.Minimized)
            {
                WindowState = LastWindowState;
            }

            if (!Visible)
            {
                // https://msdn.microsoft.com/en-us/library/system.windows.forms.windowstate(v=vs.100).aspx#Anchor_6
                // Before the handle for the form is created, the WindowState property takes effect when the form is shown for the first time. 
                // After the handle is created, the WindowState property is set. The result when toggling between Normal and Minimized is the same. 
                // However, when you have a Maximized window state and set WindowState to Normal , the form will be restored to its default location and size.
                if (owner != null)
                {
                    Show(owner);
                }
                else
                {
                    Show();
                }
            }

            // While a full-screen application runs, activation is skipped unless forced. Visible
            // modal forms owned by this form are brought forward instead of the form itself, so a
            // pending dialog stays on top.
            if (force || !IsRunningFullScreenApplication)
            {
                var modalForms = OwnedForms.Where(form => form.Modal && form.Visible).ToArray();
                if (modalForms.Any())
                {
                    modalForms.ForEach(form =>
                    {
                        form.BringToFront();
                        form.Activate();
                    });
                }
                else
                {
                    BringToFront();
                    Activate();
                }
            }
            Application.DoEvents(); // dirty workarround for #image disposed race conflict failure when AutofitColumns
        }

        /// <summary>
        /// Send a window to the bottom of the z-order
        /// </summary>
        public void NoActivate()
        {
            // Sends the form to the bottom of the z-order without activating, moving or resizing
            // it. Then it hands foreground, activation and focus to the taskbar window, if found,
            // and clears Form's non-public Active flag. Failures in those last two steps are
            // ignored.
            NativeMethods.SetWindowPos(new HandleRef(this, Handle), NativeMethods.BottomHandleRef, 0, 0, 0, 0,
                NativeMethods.SetWindowPosFlags.SWP_NOACTIVATE | NativeMethods.SetWindowPosFlags.SWP_NOMOVE | NativeMethods.SetWindowPosFlags.SWP_NOSIZE);

            try
            {
                var preLastActiveWindow = NativeMethods.FindWindow("Shell_TrayWnd", null);
                if (preLastActiveWindow != IntPtr.Zero)
                {
                    NativeMethods.SetForegroundWindow(preLastActiveWindow);
                    NativeMethods.SetActiveWindow(preLastActiveWindow);
                    NativeMethods.SetFocus(preLastActiveWindow);
                }
            }
            catch
            {
                // igored
            }
            try
            {
                Active = false;
            }
            catch
            {
                // igored
            }
        }

        /// <summary>
        /// Runs ProcessDialogKey with keyData through the BeginInvokeIfRequired extension.
        /// </summary>
        public void PostProcessDialogKey(Keys keyData)
        {
            this.BeginInvokeIfRequired(new Func<Keys, bool>(ProcessDialogKey), keyData);
        }

        public event PropertyChangingEventHandler PropertyChanging;
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns false and raises nothing when Equals reports the values equal, for example
        /// storage 5 and value 5. Otherwise it raises PropertyChanging, stores the value, raises
        /// PropertyChanged and returns true. The property name comes from the expression.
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

        /// <summary>
        /// The 192 DPI design baseline with AutoScaleMode.Dpi scales controls by screen DPI / 192.
        /// On a 96 DPI screen, that is a factor of 0.5.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            toolTip = new ToolTip(components);
            SuspendLayout();
            toolTip.ShowAlways = true;
            AutoScaleDimensions = new SizeF(192F, 192F);
            AutoScaleMode = AutoScaleMode.Dpi;
            BackgroundImageLayout = ImageLayout.Center;
            ClientSize = new Size(274, 229);
            DoubleBuffered = true;
            KeyPreview = true;
            Name = "FormBase";
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterParent;
            ResumeLayout(false);
        }

        #endregion Methods

        #region Fields (5)

        private static readonly ILog AnotarLogger = LogManager.GetLogger(typeof(FormBase));
        /// <summary>
        /// Null when Form has no non-public instance property named Active. The Active getter then
        /// reads false.
        /// </summary>
        private static readonly PropertyInfo PtrActive = typeof(Form).GetProperty("Active", BindingFlags.Instance | BindingFlags.NonPublic);
        /// <summary>
        /// RegisterWindowMessage returns the same id for the same string in every process, so the
        /// id is fixed for the session.
        /// </summary>
        protected static readonly int WmAppbar = NativeMethods.RegisterWindowMessage("Zenvitor.AudioRecorder.Free.Controls.Forms.FormBase.AppBarMessage");

        private readonly CancellationTokenSource _cancelSubscribe;

        private readonly ISubject<bool> _rePaintShadowSubject;
        /// <summary>
        /// Set around the base size calculations and WM_WINDOWPOSCHANGED, and read by CreateParams.
        /// </summary>
        private volatile bool _hackNcCalcSize;
        /// <summary>
        /// Set in OnFormClosed and read in Dispose to decide whether closing still has to run.
        /// </summary>
        private volatile bool _formClosed;

        private IContainer components;
        /// <summary>
        /// Created in the components container, so disposing components in Dispose disposes it too.
        /// It is shared with subclasses.
        /// </summary>
        protected internal ToolTip toolTip;

        #endregion Fields

        #region Nested Types

        /// <summary>
        /// System relies on DWM or CS_DROPSHADOW, BuiltIn uses a ShadowFormBase window, and Custom
        /// makes this class create neither.
        /// </summary>
        public enum ShadowType
        {
            System,
            BuiltIn,
            Custom
        }

        #endregion Nested Types
    }
}
