/*
 * Shows a borderless overlay window over a parent control that darkens everything except a
 * selectable target rectangle, and lets the user move or resize that rectangle with the left mouse
 * button. The rectangle is stored in client (display) pixels, while the public TargetRectangle
 * property reads and writes it in source-image pixels, scaling by SourceOriginalSize and undoing
 * or applying RotateFlip. Mouse events become Rx streams: hovering picks a resize cursor, and
 * pressing picks a hit-test zone that later moves drive. Every drag step goes back through the
 * TargetRectangle setter, which clamps the rectangle, repaints and raises change events. All
 * subscriptions end when the shared cancellation token is cancelled in Dispose.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using NativeMethods = Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods;
using Rectangle = System.Drawing.Rectangle;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive
{
    internal class FormPlayerCaptureMask : ShadowWindow
    {
        /// <summary>
        /// Cancelled in Dispose; every Rx subscription in this class is tied to its token, so
        /// cancelling it ends them all together.
        /// </summary>
        private readonly CancellationTokenSource _cancelSubscribe;

        /// <summary>
        /// Carries true on each left press and false on each left release; the constructor turns
        /// its distinct changes into DraggingStart and DraggingStop.
        /// </summary>
        private readonly ISubject<bool> _draggingSubject;

        /// <summary>
        /// Last value given to InitialTargetRectangle, in source coordinates; ResetTargetRectangle
        /// returns to it once it has been set.
        /// </summary>
        private RectangleF _initialTargetRectangle;

        /// <summary>
        /// Becomes true the first time InitialTargetRectangle changes, and nothing here sets it
        /// back, so from then on ResetTargetRectangle prefers the initial rectangle.
        /// </summary>
        private volatile bool _isSetInitialTargetRectangle;

        /// <summary>
        /// Backing field for RotateFlip; both directions of the TargetRectangle conversion branch
        /// on it.
        /// </summary>
        private RotateFlipType _rotateFlip;

        /// <summary>
        /// Selection in client (display) coordinates, already rotated and scaled; painting and hit
        /// tests use it directly. It stays empty until something first assigns TargetRectangle, and
        /// OnShown and OnResize use that emptiness to choose a reset.
        /// </summary>
        private RectangleF _targetRectangle;

        /// <summary>
        /// The value last passed to the TargetRectangle setter, before any clamping, in source
        /// coordinates; it is replayed on show and resize so the display rectangle can be
        /// recomputed for the new client size.
        /// </summary>
        private RectangleF _targetRectangleReal;

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Managed cleanup only: cancelling stops the mouse and dragging subscriptions, and
            // completing the subject ends its DistinctUntilChanged chain.
            if (disposing)
            {
                _cancelSubscribe.Cancel();
                _draggingSubject.OnCompleted();

                if (components != null)
                    components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// On show, either starts from the default selection or reapplies the last requested source
        /// rectangle, so the display rectangle matches the client size at that moment.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            // An empty display rectangle means no selection was ever applied, so defaults are
            // chosen by ResetTargetRectangle instead of replaying an empty value.
            if (_targetRectangle.IsEmpty)
                ResetTargetRectangle();
            else
                TargetRectangle = _targetRectangleReal;
        }

        /// <summary>
        /// A new client size changes the source-to-client scale, so the stored source-space request
        /// is passed through the setter again to rebuild the display rectangle.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);

            if (_targetRectangle.IsEmpty)
                ResetTargetRectangle();
            else
                TargetRectangle = _targetRectangleReal;
        }

        /// <summary>
        /// Paints the dimmed surround, a dashed outline and eight square handles, all from the
        /// display-space rectangle.
        /// </summary>
        protected override void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner, float scaleX = 1,
            float scaleY = 1)
        {
            var target = _targetRectangle;
            // Without DPI scaling the size shrinks by one pixel, because GDI+ DrawRectangle
            // strokes the right and bottom edges at X+Width and Y+Height; this keeps the outline
            // on the rectangle's last column and row.
            if (!DpiEx.Scaled)
                target = new RectangleF(target.Left, target.Top, target.Width - 1, target.Height - 1);

            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (DpiEx.Scaled)
                g.PixelOffsetMode = PixelOffsetMode.Half;

            // Clears the surface to a colour with alpha 1 rather than 0 before drawing.
            g.Clear(Color.FromArgb(1, Color.Transparent));

            // Fills the inner area minus the target with BackColor (semi-transparent black from
            // the constructor), so only the selection stays undimmed.
            using (var brush1 = new SolidBrush(BackColor))
            using (var rgn1 = new Region(rcInner))
            {
                rgn1.Exclude(target);
                g.FillRegion(brush1, rgn1);
            }

            // Outline and handles are drawn only while the window is enabled and a selection
            // exists.
            if (Enabled && !target.IsEmpty)
            {
                // The pen width follows scaleX, and a GDI+ dash pattern is measured in pen widths,
                // so the 5-on, 2-off dashes grow with the scale.
                using (var pen = new Pen(ForeColor, scaleX)
                {
                    DashPattern = new float[] {5, 2},
                    DashCap = DashCap.Flat
                })
                    g.DrawRectangle(pen, target);

                // Each handle is a square of side 2r centred on a corner or an edge midpoint.
                using (var brush = new SolidBrush(ForeColor))
                {
                    // Half-size r of each handle. Examples: a 10x50 target gives 2 at any scale;
                    // 100x100 at scaleX 1 gives 3; 20x100 at scaleX 1.5 gives 3; 100x100 at scaleX
                    // 2 gives 6.
                    var r = target.Width < 13 || target.Height < 13
                        ? 2
                        : scaleX <= 1
                            ? 3
                            : target.Width < 26 || target.Height < 26
                                ? 2*scaleX
                                : 3*scaleX;

                    // Order: the four corners, then the top, bottom, left and right edge
                    // midpoints.
                    g.FillRectangles(brush, new[]
                    {
                        RectangleF.FromLTRB(target.Left - r, target.Top - r, target.Left + r, target.Top + r),
                        RectangleF.FromLTRB(target.Left - r, target.Bottom - r, target.Left + r, target.Bottom + r),
                        RectangleF.FromLTRB(target.Right - r, target.Top - r, target.Right + r, target.Top + r),
                        RectangleF.FromLTRB(target.Right - r, target.Bottom - r, target.Right + r, target.Bottom + r),

                        RectangleF.FromLTRB(target.Left + target.Width/2 - r, target.Top - r,
                            target.Left + target.Width/2 + r, target.Top + r),
                        RectangleF.FromLTRB(target.Left + target.Width/2 - r, target.Bottom - r,
                            target.Left + target.Width/2 + r, target.Bottom + r),
                        RectangleF.FromLTRB(target.Left - r, target.Top + target.Height/2 - r,
                            target.Left + r, target.Top + target.Height/2 + r),
                        RectangleF.FromLTRB(target.Right - r, target.Top + target.Height/2 - r,
                            target.Right + r, target.Top + target.Height/2 + r)
                    });
                }
            }
        }

        /// <summary>
        /// Builds all mouse handling from MouseDown, MouseUp and MouseMove streams, each dropping
        /// events while the window is disabled. Hover sets the cursor, a left press fixes a
        /// hit-test zone, and moves until the next left release resize or move the selection.
        /// </summary>
        private void HandleMouseDrag()
        {
            var mouseDown = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                    h => MouseDown += h,
                    h => MouseDown -= h)
                .Where(arg => Enabled)
                .Select(pattern => pattern.EventArgs);

            var mouseUp = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                    h => MouseUp += h,
                    h => MouseUp -= h)
                .Where(arg => Enabled)
                .Select(pattern => pattern.EventArgs);

            var mouseMove = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                    h => MouseMove += h,
                    h => MouseMove -= h)
                .Where(arg => Enabled)
                .Select(pattern => pattern.EventArgs);

            // Hover with no button held only updates the cursor. Each edge owns a band of
            // EdgeThickness on both sides of it; for example, with Right at 300 and thickness 6, X
            // from 294 up to 305 is the right band and X from 306 up is outside. The right band is
            // checked before the left, so on a rectangle narrower than both bands the right side
            // wins.
            mouseMove
                .Where(args => args.Button == MouseButtons.None)
                .Select(args => args.Location)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(point =>
                {
                    // Reads the current display rectangle on every move, so the zones follow the
                    // selection after a drag.
                    var rc = _targetRectangle;
                    if (point.X >= rc.Right + EdgeThickness.Right) // right outer
                        ResetCursor();
                    else if (point.X >= rc.Right - EdgeThickness.Right) // right
                        if (point.Y >= rc.Bottom + EdgeThickness.Bottom) // bottom outer
                            ResetCursor();
                        else if (point.Y >= rc.Bottom - EdgeThickness.Bottom) // bottom
                            Cursor = Cursors.SizeNWSE;
                        else if (point.Y < rc.Top - EdgeThickness.Top) // top outer
                            ResetCursor();
                        else if (point.Y < rc.Top + EdgeThickness.Top) // top
                            Cursor = Cursors.SizeNESW;
                        else // middle
                            Cursor = Cursors.SizeWE;
                    else if (point.X < rc.Left - EdgeThickness.Left) // left outer
                        ResetCursor();
                    else if (point.X < rc.Left + EdgeThickness.Left) // left
                        if (point.Y >= rc.Bottom + EdgeThickness.Bottom) // bottom outer
                            ResetCursor();
                        else if (point.Y >= rc.Bottom - EdgeThickness.Bottom) // bottom
                            Cursor = Cursors.SizeNESW;
                        else if (point.Y < rc.Top - EdgeThickness.Top) // outer
                            ResetCursor();
                        else if (point.Y < rc.Top + EdgeThickness.Top) // top
                            Cursor = Cursors.SizeNWSE;
                        else // middle
                            Cursor = Cursors.SizeWE;
                    else // middle
                        if (point.Y >= rc.Bottom + EdgeThickness.Bottom) // bottom outer
                            ResetCursor();
                        else if (point.Y >= rc.Bottom - EdgeThickness.Bottom) // bottom
                            Cursor = Cursors.SizeNS;
                        else if (point.Y < rc.Top - EdgeThickness.Top) // top outer
                            ResetCursor();
                        else if (point.Y < rc.Top + EdgeThickness.Top) // top
                            Cursor = Cursors.SizeNS;
                        else // middle
                            Cursor = Cursors.SizeAll;
                }, _cancelSubscribe.Token);

            // On a left press, classifies the point into the same zones the cursor code uses, but
            // as Win32 hit-test codes: corners, edges, HTCLIENT for the interior, and HTNOWHERE
            // outside all bands. It also captures the rectangle as it was at the press.
            var hitTests = mouseDown
                .Where(args => args.Button == MouseButtons.Left)
                .Select(args => args.Location)
                .Select(point =>
                {
                    var hitest = NativeMethods.HitTests.HTNOWHERE;
                    var rcTarget = _targetRectangle;
                    if (point.X >= rcTarget.Right + EdgeThickness.Right) // right outer
                    {
                    }
                    else if (point.X >= rcTarget.Right - EdgeThickness.Right) // right
                        if (point.Y >= rcTarget.Bottom + EdgeThickness.Bottom) // bottom outer
                        {
                        }
                        else if (point.Y >= rcTarget.Bottom - EdgeThickness.Bottom) // bottom
                            hitest = NativeMethods.HitTests.HTBOTTOMRIGHT;
                        else if (point.Y < rcTarget.Top - EdgeThickness.Top) // top outer
                        {
                        }
                        else if (point.Y < rcTarget.Top + EdgeThickness.Top) // top
                            hitest = NativeMethods.HitTests.HTTOPRIGHT;
                        else // middle
                            hitest = NativeMethods.HitTests.HTRIGHT;
                    else if (point.X < rcTarget.Left - EdgeThickness.Left) // left outer
                    {
                    }
                    else if (point.X < rcTarget.Left + EdgeThickness.Left) // left
                        if (point.Y >= rcTarget.Bottom + EdgeThickness.Bottom) // bottom outer
                        {
                        }
                        else if (point.Y >= rcTarget.Bottom - EdgeThickness.Bottom) // bottom
                            hitest = NativeMethods.HitTests.HTBOTTOMLEFT;
                        else if (point.Y < rcTarget.Top - EdgeThickness.Top) // outer
                        {
                        }
                        else if (point.Y < rcTarget.Top + EdgeThickness.Top) // top
                            hitest = NativeMethods.HitTests.HTTOPLEFT;
                        else // middle
                            hitest = NativeMethods.HitTests.HTLEFT;
                    else // middle
                        if (point.Y >= rcTarget.Bottom + EdgeThickness.Bottom) // bottom outer
                        {
                        }
                        else if (point.Y >= rcTarget.Bottom - EdgeThickness.Bottom) // bottom
                            hitest = NativeMethods.HitTests.HTBOTTOM;
                        else if (point.Y < rcTarget.Top - EdgeThickness.Top) // top outer
                        {
                        }
                        else if (point.Y < rcTarget.Top + EdgeThickness.Top) // top
                            hitest = NativeMethods.HitTests.HTTOP;
                        else // middle
                            hitest = NativeMethods.HitTests.HTCLIENT;

                    // OldTarget freezes the rectangle at the press, so every later move is
                    // measured from one fixed origin rather than added up step by step.
                    return new {Point = point, Hittest = hitest, OldTarget = rcTarget};
                });

            var ptMouseLeftUp = mouseUp
                .Where(args => args.Button == MouseButtons.Left)
                .Select(args => args.Location);
            var ptMouseLeftMove = mouseMove
                .Where(args => args.Button == MouseButtons.Left)
                .Select(args => args.Location);

            // Every left press raises dragging start, including presses outside the rectangle that
            // leave the zone at HTNOWHERE.
            hitTests.Subscribe(arg =>
            {
                _draggingSubject.OnNext(true);
            }, _cancelSubscribe.Token);

            // The subject's DistinctUntilChanged turns repeated values into a single start or stop
            // event.
            ptMouseLeftUp.Subscribe(arg =>
            {
                _draggingSubject.OnNext(false);
            }, _cancelSubscribe.Token);

            // For each press, pairs the press point and then each following left-button move with
            // the next move, until a left release ends that drag. Only the newest point of each
            // pair is used below.
            hitTests
                .SelectMany(ptDown => ptMouseLeftMove.StartWith(ptDown.Point).Zip(ptMouseLeftMove,
                        (prev, next) => new {Prev = prev, Next = next})
                        .TakeUntil(ptMouseLeftUp),
                    (down, move) => new {Down = down, Move = move})
                .Subscribe(arg =>
                {
                    // Drag offset is the current point minus the press point, applied to the
                    // rectangle saved at the press. Example: saved (100,100,200,150), press at
                    // (300,180), move to (320,180) gives offset (20,0), origNewPoint (120,100) and
                    // origEndPoint (320,250).
                    var origTargetRect = arg.Down.OldTarget;
                    var origNewPoint = origTargetRect.Location + (Size)(arg.Move.Next - (Size)arg.Down.Point);

                    var origEndPoint = origNewPoint + origTargetRect.Size;

                    // Clamps use the present display rectangle, so the edges that are not being
                    // dragged stay where they are now.
                    var rcOldTarget = _targetRectangle;
                    var rcTargetLeft = rcOldTarget.Left;
                    var rcTargetTop = rcOldTarget.Top;
                    var rcTargetRight = rcOldTarget.Right;
                    var rcTargetBottom = rcOldTarget.Bottom;
                    var rcClient = ClientRectangle;

                    // resize
                    switch (arg.Down.Hittest)
                    {
                        // Moving keeps the size and holds the whole rectangle inside the client
                        // area. Example: client 400 wide, width 200, origNewPoint.X 250 gives left
                        // 200 and right 400. MinSize is not checked here.
                        case NativeMethods.HitTests.HTCLIENT:
                            rcTargetLeft = Math.Max(rcClient.Left, Math.Min(origNewPoint.X, rcClient.Right - rcOldTarget.Width));
                            rcTargetTop = Math.Max(rcClient.Top, Math.Min(origNewPoint.Y, rcClient.Bottom - rcOldTarget.Height));
                            rcTargetRight = rcTargetLeft + rcOldTarget.Width;
                            rcTargetBottom = rcTargetTop + rcOldTarget.Height;
                            break;
                        // A left edge may not pass the client's left side or come closer than
                        // MinSize.Width to the current right edge; with Right 300 and MinSize 9
                        // the left edge stops at 291.
                        case NativeMethods.HitTests.HTLEFT:
                            rcTargetLeft = Math.Max(rcClient.Left, Math.Min(origNewPoint.X, rcOldTarget.Right - MinSize.Width));
                            break;
                        // A right edge stays at least MinSize.Width past the current left edge and
                        // never beyond the client's right side. In the example above, client width
                        // 400 gives a right edge of 320.
                        case NativeMethods.HitTests.HTRIGHT:
                            rcTargetRight = Math.Max(rcOldTarget.Left + MinSize.Width,
                                Math.Min(origEndPoint.X, rcClient.Right));
                            break;
                        // The top edge follows the same rules as the left, using MinSize.Height
                        // and the current bottom edge.
                        case NativeMethods.HitTests.HTTOP:
                            rcTargetTop = Math.Max(rcClient.Top, Math.Min(origNewPoint.Y, rcOldTarget.Bottom - MinSize.Height));
                            break;
                        // Corner zones combine the clamps of their two edges, each one on its own.
                        case NativeMethods.HitTests.HTTOPLEFT:
                            rcTargetLeft = Math.Max(rcClient.Left, Math.Min(origNewPoint.X, rcOldTarget.Right - MinSize.Width));
                            rcTargetTop = Math.Max(rcClient.Top, Math.Min(origNewPoint.Y, rcOldTarget.Bottom - MinSize.Height));
                            break;
                        case NativeMethods.HitTests.HTTOPRIGHT:
                            rcTargetTop = Math.Max(rcClient.Top, Math.Min(origNewPoint.Y, rcOldTarget.Bottom - MinSize.Height));
                            rcTargetRight = Math.Max(rcOldTarget.Left + MinSize.Width,
                                Math.Min(origEndPoint.X, rcClient.Right));
                            break;
                        // The bottom edge follows the same rules as the right, using
                        // MinSize.Height and the client's bottom side.
                        case NativeMethods.HitTests.HTBOTTOM:
                            rcTargetBottom = Math.Max(rcOldTarget.Top + MinSize.Height,
                                Math.Min(origEndPoint.Y, rcClient.Bottom));
                            break;
                        case NativeMethods.HitTests.HTBOTTOMLEFT:
                            rcTargetLeft = Math.Max(rcClient.Left, Math.Min(origNewPoint.X, rcOldTarget.Right - MinSize.Width));
                            rcTargetBottom = Math.Max(rcOldTarget.Top + MinSize.Height,
                                Math.Min(origEndPoint.Y, rcClient.Bottom));
                            break;
                        case NativeMethods.HitTests.HTBOTTOMRIGHT:
                            rcTargetRight = Math.Max(rcOldTarget.Left + MinSize.Width,
                                Math.Min(origEndPoint.X, rcClient.Right));
                            rcTargetBottom = Math.Max(rcOldTarget.Top + MinSize.Height,
                                Math.Min(origEndPoint.Y, rcClient.Bottom));
                            break;
                    }

                    // HTNOWHERE matches no case, so the rectangle is rebuilt unchanged yet still
                    // goes through the setter below.
                    var newTarget = RectangleF.FromLTRB(rcTargetLeft, rcTargetTop, rcTargetRight, rcTargetBottom);

                    // Puts the new display rectangle in the field only long enough for the getter
                    // to convert it to source coordinates.
                    _targetRectangle = newTarget;
                    var target = TargetRectangle;
                    // Puts the old rectangle back so the setter sees a change and reports the
                    // pre-move rectangle as the old value of TargetRectangleChanged.
                    _targetRectangle = rcOldTarget;

                    // Passing through the public setter clamps in source space, converts back to
                    // display space, repaints and raises events, the same as a change made by
                    // code.
                    TargetRectangle = target;
                }, _cancelSubscribe.Token);
        }

        #region Auto Generated
        /// <summary>
        ///     Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Creates the cancellation source and subject before anything subscribes, because every
        /// subscription below needs its token. It then applies the default edge bands and minimum
        /// size, styles the window, covers the parent's window rectangle and wires the mouse.
        /// </summary>
        public FormPlayerCaptureMask(Control parentControl) : base(parentControl)
        {
            _cancelSubscribe = new CancellationTokenSource();
            _draggingSubject = new Subject<bool>();
            // Dragging events are observed through a ControlSchedulerEx built on this form, and
            // only when the pressed state actually flips.
            _draggingSubject.DistinctUntilChanged()
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(down =>
                {
                    if (down)
                        DraggingStart.Raise(this, EventArgs.Empty);
                    else
                        DraggingStop.Raise(this, EventArgs.Empty);
                }, _cancelSubscribe.Token);

            // Grab bands of 6 on every side, scaled by DpiEx.
            EdgeThickness = DpiEx.GetScaledPadding(6, 6, 6, 6);
            // Smallest width and height, in client pixels, that a resize by dragging may leave.
            MinSize = new Size(9, 9);

            InitializeComponent();

            CornerRadius = ArcRadius.Empty;
            CornerRadiusAdjust = ArcRadius.Empty;
            ShadowThickness = 0;
            // Alpha 221 out of 255 dims the area outside the selection heavily but not fully.
            BackColor = Color.FromArgb(221, Color.Black);
            ForeColor = Color.FromArgb(102, 204, 255);
            // Bounds are set from the parent control's window rectangle as returned by
            // GetWindowRect.
            var rcParent = default(NativeMethods.RECT);
            NativeMethods.GetWindowRect(ParentControl.Handle, ref rcParent);
            Bounds = rcParent;
            HandleMouseDrag();
        }

        /// <summary>
        /// Half-width of the grab band that straddles each edge of the selection, used by both the
        /// cursor test and the press hit test.
        /// </summary>
        public Padding EdgeThickness { get; set; }

        /// <summary>
        /// Enforced only for edge and corner drags; moving and programmatic assignment do not check
        /// it.
        /// </summary>
        public Size MinSize { get; set; }

        /// <summary>
        /// Source-space rectangle that ResetTargetRectangle returns to once it has been set.
        /// </summary>
        public virtual RectangleF InitialTargetRectangle
        {
            get { return _initialTargetRectangle; }
            set
            {
                // Only a value that SetProperty accepts as a change marks the initial rectangle as
                // set and applies it as the selection.
                if (SetProperty(ref _initialTargetRectangle, value,
                    () => InitialTargetRectangle))
                {
                    _isSetInitialTargetRectangle = true;
                    TargetRectangle = value;
                }
            }
        }

        /// <summary>
        /// Public face of the selection in source-image coordinates. The getter turns the display
        /// rectangle back into source pixels; the setter clamps a source rectangle and maps it onto
        /// the display.
        /// </summary>
        public virtual RectangleF TargetRectangle
        {
            get
            {
                var rcClient = ClientRectangle;
                var rcRet = _targetRectangle;

                // When nothing is selected, returns a rectangle of OriginalSize at the origin, or
                // the client rectangle if OriginalSize has a zero side.
                if (rcRet.IsEmpty)
                    if (OriginalSize.Width != 0 && OriginalSize.Height != 0)
                        return new RectangleF(PointF.Empty, OriginalSize);
                    else
                        return rcClient;

                // With no OriginalSize, the display rectangle is returned as is, without rotation
                // or scaling.
                if (OriginalSize.Width == 0 ||
                    OriginalSize.Height == 0)
                    return rcRet;

                // Undoes the display rotation and flip, turning the rectangle back into unrotated
                // orientation; each case is the inverse of the matching case in the setter.
                switch (RotateFlip)
                {
                    case RotateFlipType.Rotate90FlipNone:
                        // Example: client 300x400, display (150,0,150,200) becomes (0,0,200,150).
                        rcRet = new RectangleF(rcRet.Top, rcClient.Width - rcRet.Right, rcRet.Height, rcRet.Width);
                        break;
                    case RotateFlipType.Rotate180FlipNone:
                        rcRet = new RectangleF(new PointF(rcClient.Width - rcRet.Right, rcClient.Height - rcRet.Bottom), rcRet.Size);
                        break;
                    case RotateFlipType.Rotate270FlipNone:
                        rcRet = new RectangleF(rcClient.Height - rcRet.Bottom, rcRet.Left, rcRet.Height, rcRet.Width);
                        break;
                    case RotateFlipType.RotateNoneFlipX:
                        rcRet = new RectangleF(new PointF(rcClient.Width - rcRet.Right, rcRet.Top), rcRet.Size);
                        break;
                    case RotateFlipType.Rotate90FlipX:
                        rcRet = new RectangleF(rcClient.Height - rcRet.Bottom, rcClient.Width - rcRet.Right, rcRet.Height, rcRet.Width);
                        break;
                    case RotateFlipType.Rotate180FlipX:
                        rcRet = new RectangleF(new PointF(rcRet.Left, rcClient.Height - rcRet.Bottom), rcRet.Size);
                        break;
                    case RotateFlipType.Rotate270FlipX:
                        rcRet = new RectangleF(rcRet.Top, rcRet.Left, rcRet.Height, rcRet.Width);
                        break;
                }

                // Scales client pixels up to source pixels. Decimal keeps the ratio exact: client
                // 400x300 with source 1920x1080 gives factors 4.8 and 3.6, so (100,75,200,150)
                // becomes (480,270,960,540).
                if (SourceOriginalSize.Width != 0 &&
                    SourceOriginalSize.Height != 0)
                {
                    decimal x1, y1;
                    x1 = y1 = 1;
                    switch (RotateFlip)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                        case RotateFlipType.Rotate180FlipNone:
                        case RotateFlipType.RotateNoneFlipX:
                        case RotateFlipType.Rotate180FlipX:
                            x1 = (decimal)SourceOriginalSize.Width/rcClient.Width;
                            y1 =(decimal)SourceOriginalSize.Height/rcClient.Height;
                            break;
                        case RotateFlipType.Rotate90FlipNone:
                        case RotateFlipType.Rotate270FlipNone:
                        case RotateFlipType.Rotate90FlipX:
                        // After a quarter turn, client height matches source width and client
                        // width matches source height, so the divisors swap.
                        case RotateFlipType.Rotate270FlipX:
                            // back to original
                            x1 = (decimal)SourceOriginalSize.Width/rcClient.Height;
                            y1 = (decimal)SourceOriginalSize.Height/rcClient.Width;
                            break;
                    }
                    rcRet = new RectangleF((float)((decimal)rcRet.X*x1), (float)((decimal)rcRet.Y*y1), (float)((decimal)rcRet.Width*x1), (float)((decimal)rcRet.Height*y1));

                    // Clamps in source space: an oversized side is cut to the full source size,
                    // then an edge past a bound is moved back inside. Example: width 1920, X 1800
                    // and width 300 overflow by 180, so X becomes 1620.
                    var rcOriginalClient = new RectangleF(PointF.Empty, SourceOriginalSize);
                    // limit size of rectangle by original size
                    if (rcRet.Width > rcOriginalClient.Width)
                        rcRet = new RectangleF(rcOriginalClient.Left, rcRet.Top, rcOriginalClient.Width, rcRet.Height);
                    if (rcRet.Height > rcOriginalClient.Height)
                        rcRet = new RectangleF(rcRet.Left, rcOriginalClient.Top, rcRet.Width, rcOriginalClient.Height);

                    // limit edges
                    if (rcRet.Left < rcOriginalClient.Left)
                        rcRet = new RectangleF(new PointF(rcOriginalClient.Left, rcRet.Top), rcRet.Size);
                    if (rcRet.Top < rcOriginalClient.Top)
                        rcRet = new RectangleF(new PointF(rcRet.Left, rcOriginalClient.Top), rcRet.Size);
                    if (rcRet.Right > rcOriginalClient.Right)
                        rcRet = new RectangleF(new PointF(rcRet.Left-(rcRet.Right-rcOriginalClient.Right), rcRet.Top), rcRet.Size);
                    if (rcRet.Bottom > rcOriginalClient.Bottom)
                        rcRet = new RectangleF(new PointF(rcRet.Left, rcRet.Top - (rcRet.Bottom - rcOriginalClient.Bottom)), rcRet.Size);
                }

                // Rounds to whole pixels, so reading back what was just written can differ by a
                // fraction.
                return Rectangle.Round(rcRet);
            }
            set
            {
                // The raw request is recorded before clamping, even when the display rectangle
                // ends up unchanged.
                _targetRectangleReal = value;

                var rcClient = ClientRectangle;
                var rcValue = value;

                // size it with the original size
                var rcOriginalClient = SourceOriginalSize.Width == 0 || SourceOriginalSize.Height == 0
                    ? (RectangleF)rcClient
                    : new RectangleF(PointF.Empty, SourceOriginalSize);
                // limit size of rectangle by original size
                if (rcValue.Width > rcOriginalClient.Width)
                    rcValue = new RectangleF(rcOriginalClient.Left, rcValue.Top, rcOriginalClient.Width, rcValue.Height);
                if (rcValue.Height > rcOriginalClient.Height)
                    rcValue = new RectangleF(rcValue.Left, rcOriginalClient.Top, rcValue.Width, rcOriginalClient.Height);

                // limit edges
                if (rcValue.Left < rcOriginalClient.Left)
                    rcValue = new RectangleF(new PointF(rcOriginalClient.Left, rcValue.Top), rcValue.Size);
                if (rcValue.Top < rcOriginalClient.Top)
                    rcValue = new RectangleF(new PointF(rcValue.Left, rcOriginalClient.Top), rcValue.Size);
                if (rcValue.Right > rcOriginalClient.Right)
                    rcValue = new RectangleF(new PointF(rcValue.Left-(rcValue.Right-rcOriginalClient.Right), rcValue.Top), rcValue.Size);
                if (rcValue.Bottom > rcOriginalClient.Bottom)
                    rcValue = new RectangleF(new PointF(rcValue.Left, rcValue.Top - (rcValue.Bottom - rcOriginalClient.Bottom)), rcValue.Size);

                // Converts a clamped source rectangle to display space: first scales by
                // client/source, then applies RotateFlip. Example: source 1920x1080,
                // Rotate90FlipNone, client 300x400: (0,0,960,540) scales by 400/1920 and 300/1080
                // to (0,0,200,150), then rotates to (150,0,150,200).
                if (SourceOriginalSize.Width != 0 &&
                    SourceOriginalSize.Height != 0)
                {
                    decimal x1, y1;
                    x1 = y1 = 1;
                    switch (RotateFlip)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                        case RotateFlipType.Rotate180FlipNone:
                        case RotateFlipType.RotateNoneFlipX:
                        case RotateFlipType.Rotate180FlipX:
                            x1 = (decimal)ClientRectangle.Width/SourceOriginalSize.Width;
                            y1 = (decimal)ClientRectangle.Height/SourceOriginalSize.Height;
                            break;
                        case RotateFlipType.Rotate90FlipNone:
                        case RotateFlipType.Rotate270FlipNone:
                        case RotateFlipType.Rotate90FlipX:
                        case RotateFlipType.Rotate270FlipX:
                            x1 = (decimal) ClientRectangle.Height/SourceOriginalSize.Width;
                            y1 = (decimal) ClientRectangle.Width/SourceOriginalSize.Height;
                            break;
                    }

                    rcValue = new RectangleF((float) ((decimal) rcValue.X*x1), (float) ((decimal) rcValue.Y*y1),
                        (float) ((decimal) rcValue.Width*x1), (float) ((decimal) rcValue.Height*y1));

                    // Each case places the scaled rectangle where that rotation or flip puts it in
                    // the client area; the getter holds the inverse mapping.
                    switch (RotateFlip)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            break;
                        case RotateFlipType.Rotate90FlipNone:
                            rcValue = new RectangleF(rcClient.Width - rcValue.Bottom, rcValue.Left, rcValue.Height,
                                rcValue.Width);
                            break;
                        case RotateFlipType.Rotate180FlipNone:
                            rcValue = new RectangleF(
                                new PointF(rcClient.Width - rcValue.Right, rcClient.Height - rcValue.Bottom),
                                rcValue.Size);
                            break;
                        case RotateFlipType.Rotate270FlipNone:
                            rcValue = new RectangleF(rcValue.Top, rcClient.Height - rcValue.Right, rcValue.Height,
                                rcValue.Width);
                            break;
                        case RotateFlipType.RotateNoneFlipX:
                            rcValue = new RectangleF(new PointF(rcClient.Width - rcValue.Right, rcValue.Top),
                                rcValue.Size);
                            break;
                        case RotateFlipType.Rotate90FlipX:
                            rcValue = new RectangleF(rcClient.Width - rcValue.Bottom, rcClient.Height - rcValue.Right,
                                rcValue.Height, rcValue.Width);
                            break;
                        case RotateFlipType.Rotate180FlipX:
                            rcValue = new RectangleF(new PointF(rcValue.Left, rcClient.Height - rcValue.Bottom),
                                rcValue.Size);
                            break;
                        case RotateFlipType.Rotate270FlipX:
                            rcValue = new RectangleF(rcValue.Top, rcValue.Left, rcValue.Height, rcValue.Width);
                            break;
                    }
                }

                // Repaint and events happen only when the display rectangle really changes.
                if (_targetRectangle != rcValue)
                {
                    // The old value is read through the getter before the field changes, so both
                    // values in the event are source coordinates.
                    var rcOld = TargetRectangle;

                    _targetRectangle = rcValue;
                    Refresh();
                    OnPropertyChanged(() => TargetRectangle);

                    // The new value is read back through the getter, so listeners receive the
                    // rounded, clamped source rectangle.
                    TargetRectangleChanged.Raise(this, DataChangedEventArgs.Create(rcOld, TargetRectangle));
                }
            }
        }

        /// <summary>
        /// Rotation and flip applied to the source when it is shown; changing it keeps the same
        /// source-space selection.
        /// </summary>
        public RotateFlipType RotateFlip
        {
            get { return _rotateFlip; }
            set
            {
                // The selection is read in source coordinates before the rotation changes, because
                // the getter depends on RotateFlip.
                var target = TargetRectangle;
                if (SetProperty(ref _rotateFlip, value, () => RotateFlip))
                {

                    // Repainting is suspended while OriginalSize and the selection change
                    // together; finally makes sure it resumes even if the reapply throws.
                    SuspendRePaint();
                    try
                    {
                        switch (value)
                        {
                            case RotateFlipType.RotateNoneFlipNone:
                            case RotateFlipType.Rotate180FlipNone:
                            case RotateFlipType.RotateNoneFlipX:
                            case RotateFlipType.Rotate180FlipX:
                                // OriginalSize is the displayed size: the source size for these
                                // cases, and width and height swapped for quarter turns.
                                OriginalSize = new Size(SourceOriginalSize.Width, SourceOriginalSize.Height);
                                break;
                            case RotateFlipType.Rotate90FlipNone:
                            case RotateFlipType.Rotate270FlipNone:
                            case RotateFlipType.Rotate90FlipX:
                            case RotateFlipType.Rotate270FlipX:
                                OriginalSize = new Size(SourceOriginalSize.Height, SourceOriginalSize.Width);
                                break;
                        }

                        // Reapplying the saved source rectangle rebuilds the display rectangle
                        // under the new rotation.
                        TargetRectangle = target;
                    }
                    finally
                    {
                        ResumeRePaint();
                    }
                }
            }
        }

        /// <summary>
        /// Raised by the TargetRectangle setter with the old and new selection in source
        /// coordinates.
        /// </summary>
        public event EventHandler<DataChangedEventArgs<RectangleF>> TargetRectangleChanged;

        /// <summary>
        /// Raised when a left press begins, even outside the selection.
        /// </summary>
        public event EventHandler DraggingStart;

        /// <summary>
        /// Raised on left release after a press.
        /// </summary>
        public event EventHandler DraggingStop;

        /// <summary>
        /// Picks the default selection in this order: the initial rectangle once set, otherwise the
        /// whole source image, otherwise the whole client area when the source size has a zero
        /// side.
        /// </summary>
        public void ResetTargetRectangle()
        {
            var rc = _isSetInitialTargetRectangle
                ? InitialTargetRectangle
                : SourceOriginalSize.Width == 0 || SourceOriginalSize.Height == 0
                    ? ClientRectangle
                    : new RectangleF(PointF.Empty, SourceOriginalSize);
            TargetRectangle = rc;
        }

        /// <summary>
        ///     Required method for Designer support - do not modify
        ///     the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // FormPlayerCaptureMask
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(274, 229);
            this.ControlBox = false;
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormPlayerCaptureMask";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "PlayerCaptureMask";
            this.ResumeLayout(false);

        }
        #endregion
    }
}
