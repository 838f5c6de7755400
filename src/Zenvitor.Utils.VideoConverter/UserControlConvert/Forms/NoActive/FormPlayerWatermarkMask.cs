/*
 * Draws a borderless overlay over the parent control's window that paints video watermarks and
 * lets the user select, move and resize them with the mouse. Each Watermark in WatermarksSource
 * stores Rectangle as fractions of a reference area: the client area, or the largest centred area
 * with ReferenceSize's aspect ratio. PerformPaint draws the visible ones, plus a dashed frame with
 * handles around the current item while Enabled. HandleMouseDrag builds Rx pipelines over
 * MouseDown, MouseMove and MouseUp that hit-test, set the cursor, change Position and write
 * dragged rectangles back as fractions. Presses and releases also raise DraggingStart and
 * DraggingStop through _draggingSubject.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive
{
    /// <summary>
    /// The fit-to-aspect mapping from fractions to pixels is repeated in PerformPaint, in the press
    /// and hover hit tests and in the drag handler. Any change to it has to be made in every copy,
    /// or the drawn frame, the cursor and the grabbed area will disagree.
    /// </summary>
    public class FormPlayerWatermarkMask : ShadowWindow
    {
        #region Fields

        /// <summary>
        /// Token passed to every Rx subscription made here. Cancelling it in Dispose detaches them
        /// all, including the MouseDown, MouseMove and MouseUp handlers that
        /// Observable.FromEventPattern attached.
        /// </summary>
        private readonly CancellationTokenSource _cancelSubscribe;
        /// <summary>
        /// Carries the left-button state. It gets true on each left press that passes the
        /// mouse-down filter and false on each left release while Enabled. The constructor's
        /// pipeline turns changes of this value into DraggingStart and DraggingStop.
        /// </summary>
        private readonly ISubject<bool>          _draggingSubject;

        #endregion

        #region Constructors

        public FormPlayerWatermarkMask(Control parentControl)
            : base(parentControl)
        {
            _cancelSubscribe = new CancellationTokenSource();
            _draggingSubject = new Subject<bool>();
            // DistinctUntilChanged drops repeated values, so two presses without a release in
            // between raise DraggingStart only once. ObserveOn with a ControlSchedulerEx built
            // from this form raises both events on that scheduler rather than on the producing
            // thread.
            _draggingSubject.DistinctUntilChanged()
                            .ObserveOn(new ControlSchedulerEx(this))
                            .Subscribe(down =>
                            {
                                if (down)
                                {
                                    DraggingStart.Raise(this, EventArgs.Empty);
                                }
                                else
                                {
                                    DraggingStop.Raise(this, EventArgs.Empty);
                                }
                            }, _cancelSubscribe.Token);

            // Half-width of the grip band around each edge of the current watermark. The hit tests
            // accept a point up to this many pixels inside or outside an edge, so the band is
            // twice this wide.
            EdgeThickness = DpiEx.GetScaledPadding(6, 6, 6, 6);
            // Smallest width and height, in client pixels, that an edge or corner resize can
            // leave. A move through the interior keeps the size unchanged.
            MinSize = new Size(9, 9);

            // Created before HandleMouseDrag runs because the mouse pipelines' filters and
            // projections read it on every event.
            WatermarksSource = new SyncBindingSource();
            // Any change the list reports repaints the overlay, so edits made through the list
            // show at once.
            WatermarksSource.ListChanged += (sender, args) =>
            {
                Refresh();
            };

            // On a selection change, if this source is bound to another BindingSource, its
            // Position is copied to that parent so both point at the same item. The repaint then
            // moves the dashed frame to the new current watermark. The copy is by index, so the
            // two lists stay in step only while they hold items in the same order.
            WatermarksSource.PositionChanged += (sender, args) =>
            {
                var bindingSource = sender as BindingSource;
                if (bindingSource != null)
                {
                    var parentSource = bindingSource.DataSource as BindingSource;
                    if (parentSource != null)
                    {
                        parentSource.Position = bindingSource.Position;
                    }
                }

                Refresh();
            };

            InitializeComponent();

            // Turns off the corner rounding and shadow that ShadowWindow offers, leaving a plain
            // rectangular overlay.
            CornerRadius       = ArcRadius.Empty;
            CornerRadiusAdjust = ArcRadius.Empty;
            ShadowThickness    = 0;

            BackColor = Color.Transparent;
            // ForeColor is the colour of the selection frame and its handles drawn in
            // PerformPaint.
            ForeColor = Color.FromArgb(102, 204, 255);

            // GetWindowRect gives the parent's window rectangle in screen coordinates. Using it as
            // Bounds places the overlay over the parent and replaces the size set by
            // InitializeComponent.
            NativeMethods.RECT rectWindow = default(NativeMethods.RECT);
            NativeMethods.GetWindowRect(ParentControl.Handle, ref rectWindow);
            Bounds = rectWindow;

            // Attaches the mouse pipelines. They stay attached until Dispose cancels
            // _cancelSubscribe.
            HandleMouseDrag();
        }

        #endregion

        #region Events

        /// <summary>
        /// Raised for every left press inside the overlay while Enabled with at least one
        /// watermark, whether or not a watermark was hit. DraggingStop is raised on a left release
        /// while Enabled.
        /// </summary>
        public event EventHandler DraggingStart;
        public event EventHandler DraggingStop;

        #endregion

        #region Properties

        public Padding EdgeThickness { get; set; }

        public Size MinSize { get; set; }

        /// <summary>
        /// Optional output frame size. When it is non-empty, moves and resizes are confined to the
        /// largest centred area with its aspect ratio instead of the whole client area. It does not
        /// affect painting or hit testing.
        /// </summary>
        public Size OutSize { get; set; }

        /// <summary>
        /// Items are read as Watermark; other item types are skipped by OfType. List order sets
        /// stacking: the first item is painted last, so it sits on top and is also the first one a
        /// press or hover finds.
        /// </summary>
        public BindingSource WatermarksSource { get; }

        #endregion

        #region Methods

        /// <summary>
        /// 释放所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Cancelling first detaches every Rx subscription. No mouse event or drag step can
                // then reach the subject or the binding source while they are completed and
                // disposed below.
                _cancelSubscribe.Cancel();
                _draggingSubject.OnCompleted();
                WatermarksSource.Dispose();

                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// 当 <see cref="P:System.Windows.Forms.Control.Enabled"/> 的值发生更改时发生。
        /// </summary>
        /// <param name="e">包含事件数据的 <see cref="T:System.EventArgs"/>。</param>
        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            
            // Repaint because the dashed frame and handles are drawn only while Enabled.
            Refresh();
        }

        /// <summary>
        /// 重绘窗体（至少根据其要求）。
        /// </summary>
        /// <param name="g">要绘出的 Graphics。</param>
        /// <param name="rcOuter">缩放后的外围矩形（客户区）。</param>
        /// <param name="rcInner">缩放后的内部矩形（确保在其绘图圈内绘图）。</param>
        /// <param name="scaleX">Dpi缩放比X。</param>
        /// <param name="scaleY">Dpi缩放比Y。</param>
        protected override void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner,
                                             float scaleX = 1, float scaleY = 1)
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
            g.InterpolationMode = InterpolationMode.HighQualityBicubic;

            if (!Owner.TransparencyKey.IsEmpty || DpiEx.Scaled)
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
            }

            // Clears to an almost transparent colour, with alpha 1 rather than 0. Every frame is
            // redrawn from scratch, with nothing carried over from the last paint.
            g.Clear(Color.FromArgb(1, Color.Transparent));

            // Only watermarks that would show are drawn: enabled, with a non-empty rectangle,
            // Transparency below 100, and an image or non-empty text to match their type. Reverse
            // paints the list from last to first, so earlier items land on top, which matches the
            // hit tests that check items in list order.
            WatermarksSource.OfType<Watermark>()
                            .Where(watermark => watermark != null && watermark.Enabled
                                             && !watermark.Rectangle.IsEmpty && watermark.Transparency < 100
                                             && ((watermark.Type == Watermark.WatermarkType.Image && watermark.Image != null)
                                              || (watermark.Type == Watermark.WatermarkType.Text && !string.IsNullOrEmpty(watermark.Text))))
                            .Reverse()
                            .ForEach(watermark =>
                            {
                                RectangleF referenceRect, rectangle;
                                // An empty ReferenceSize means the fractions in Rectangle are
                                // relative to the whole inner rectangle.
                                if (watermark.ReferenceSize.IsEmpty)
                                {
                                    referenceRect = rcInner;
                                }
                                else
                                {
                                    var referenceSize = watermark.ReferenceSize;

                                    // Fits ReferenceSize into rcInner keeping its aspect ratio:
                                    // the smaller scale factor wins and the other axis is centred.
                                    // Example: rcInner 800x600 and ReferenceSize 1920x1080 give
                                    // scale 0.4167 and scaleY 0.5556, so referenceRect is 800x450
                                    // at top 75. The scaleY parameter is overwritten here, so
                                    // after this point it no longer holds the ratio passed in.
                                    var scale = rcInner.Width / referenceSize.Width;
                                    scaleY = rcInner.Height / referenceSize.Height;
                                    if (scale < scaleY)
                                    {
                                        referenceRect = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - referenceSize.Height * scale) / 2,
                                                                       rcInner.Width, referenceSize.Height * scale);
                                    }
                                    else
                                    {
                                        referenceRect = new RectangleF(rcInner.Left + (rcInner.Width - referenceSize.Width * scaleY) / 2,
                                                                       rcInner.Top, referenceSize.Width * scaleY, rcInner.Height);
                                    }
                                }

                                // Turns the fractional Rectangle into pixels inside referenceRect.
                                // Continuing the example, a Rectangle of (0.1, 0.2, 0.25, 0.1)
                                // becomes x 80, y 0.2*450+75 = 165, and size 200x45.
                                rectangle = new RectangleF(watermark.Rectangle.Left * referenceRect.Width + referenceRect.Left,
                                                           watermark.Rectangle.Top * referenceRect.Height + referenceRect.Top,
                                                           watermark.Rectangle.Width * referenceRect.Width,
                                                           watermark.Rectangle.Height * referenceRect.Height);

                                switch (watermark.Type)
                                {
                                    case Watermark.WatermarkType.Image:
                                        // Stretches the whole image into the rectangle. The
                                        // watermark's ImageAttributes is applied while drawing.
                                        g.DrawImage(watermark.Image, rectangle,
                                                    0, 0, watermark.Image.Width, watermark.Image.Height,
                                                    GraphicsUnit.Pixel, watermark.ImageAttributes);
                                        break;
                                    case Watermark.WatermarkType.Text:
                                        // GenericTypographic drops the padding that default layout
                                        // adds, so the measured box fits the text closely.
                                        // MeasureTrailingSpaces keeps trailing spaces in that box,
                                        // and a font flagged GdiVerticalFont is laid out top to
                                        // bottom.
                                        using (var textFormat = new StringFormat(StringFormat.GenericTypographic)
                                                                {
                                                                    FormatFlags = StringFormat.GenericDefault.FormatFlags | StringFormatFlags.MeasureTrailingSpaces
                                                                                                                          | (watermark.TextFont.GdiVerticalFont ? StringFormatFlags.DirectionVertical : 0)
                                                                })
                                        {
                                            // Measures the text at its font's natural size, at the
                                            // origin, with the same format that is used to draw
                                            // it.
                                            var textSize = g.MeasureString(watermark.Text, watermark.TextFont, PointF.Empty, textFormat);

                                            g.TranslateTransform(rectangle.X, rectangle.Y);
                                            // Scales so the measured text box fills the rectangle
                                            // exactly, which stretches the text to the rectangle's
                                            // aspect instead of keeping the font's proportions.
                                            // Example: text measuring 100x20 drawn into a 200x45
                                            // rectangle gets scale 2 by 2.25.
                                            g.ScaleTransform(rectangle.Width / textSize.Width, rectangle.Height / textSize.Height);
                                            // Transparency in percent becomes alpha: 0 gives 255,
                                            // and 40 gives 255-102 = 153. The filter above keeps
                                            // Transparency below 100, so alpha stays above zero
                                            // (99 gives 3).
                                            using (var textBrush = new SolidBrush(Color.FromArgb(255 - (int) (watermark.Transparency * 2.55), watermark.TextColor)))
                                            {
                                                g.DrawString(watermark.Text, watermark.TextFont, textBrush, PointF.Empty, textFormat);
                                            }

                                            // Resets the translate and scale so the next watermark
                                            // and the selection frame are drawn in untransformed
                                            // coordinates.
                                            g.ResetTransform();
                                        }

                                        break;
                                }
                            });

            // The frame and handles go only around the current watermark, and only while Enabled
            // and while IsClampNeq accepts Position against -1 and Count.
            if (Enabled && WatermarksSource.Position.IsClampNeq(-1, WatermarksSource.Count))
            {
                var watermark = WatermarksSource.Current as Watermark;
                // This check ignores Transparency and content, unlike the painting filter. A fully
                // transparent or empty watermark still gets a frame that can be grabbed.
                if (watermark != null && watermark.Enabled && !watermark.Rectangle.IsEmpty)
                {
                    RectangleF referenceRect, rect;
                    if (watermark.ReferenceSize.IsEmpty)
                    {
                        referenceRect = rcInner;
                    }
                    else
                    {
                        var referenceSize = watermark.ReferenceSize;

                        var scale = rcInner.Width / referenceSize.Width;
                        scaleY = rcInner.Height / referenceSize.Height;
                        if (scale < scaleY)
                        {
                            referenceRect = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - referenceSize.Height * scale) / 2,
                                                           rcInner.Width, referenceSize.Height * scale);
                        }
                        else
                        {
                            referenceRect = new RectangleF(rcInner.Left + (rcInner.Width - referenceSize.Width * scaleY) / 2,
                                                           rcInner.Top, referenceSize.Width * scaleY, rcInner.Height);
                        }
                    }

                    rect = new RectangleF(watermark.Rectangle.Left * referenceRect.Width + referenceRect.Left,
                                          watermark.Rectangle.Top * referenceRect.Height + referenceRect.Top,
                                          watermark.Rectangle.Width * referenceRect.Width,
                                          watermark.Rectangle.Height * referenceRect.Height);

                    // Without DPI scaling the frame is shrunk by one pixel each way. GDI+
                    // DrawRectangle with a one-pixel pen covers one pixel beyond Width and Height,
                    // so this keeps the outline within the watermark's area.
                    if (!DpiEx.Scaled)
                    {
                        rect = new RectangleF(rect.Left, rect.Top, rect.Width - 1, rect.Height - 1);
                    }

                    if (!rect.IsEmpty)
                    {
                        // The pen is scaleX wide, so the frame thickens with DPI. The 5-on, 2-off
                        // dash pattern is measured in pen widths, so the dashes grow with it.
                        using (var pen = new Pen(ForeColor, scaleX))
                        {
                            pen.DashPattern = new float[] {5, 2};
                            pen.DashCap = DashCap.Flat;
                            g.DrawRectangle(pen, rect);
                        }

                        using (var brush = new SolidBrush(ForeColor))
                        {
                            // Half the side of each square handle. If either dimension is under 13
                            // it is 2. Otherwise it is 3 without scaling, 2*scaleX if either side
                            // is under 26, and 3*scaleX beyond that. Example: scaleX 1.5 and a
                            // 100x20 frame give 3, so each handle is 6x6.
                            var radius = rect.Width < 13 || rect.Height < 13 ? 2 : (scaleX <= 1 ? 3 : rect.Width < 26 || rect.Height < 26 ? 2 * scaleX : 3 * scaleX);
                            // Eight handles, centred on the four corners and the four edge
                            // midpoints, which are the grips the hit tests below accept.
                            g.FillRectangles(brush, new[]
                                                    {
                                                        RectangleF.FromLTRB(rect.Left - radius, rect.Top - radius, rect.Left + radius, rect.Top + radius),
                                                        RectangleF.FromLTRB(rect.Left - radius, rect.Bottom - radius, rect.Left + radius, rect.Bottom + radius),
                                                        RectangleF.FromLTRB(rect.Right - radius, rect.Top - radius, rect.Right + radius, rect.Top + radius),
                                                        RectangleF.FromLTRB(rect.Right - radius, rect.Bottom - radius, rect.Right + radius, rect.Bottom + radius),
                                                        RectangleF.FromLTRB(rect.Left + rect.Width / 2 - radius, rect.Top - radius, rect.Left + rect.Width / 2 + radius, rect.Top + radius),
                                                        RectangleF.FromLTRB(rect.Left + rect.Width / 2 - radius, rect.Bottom - radius, rect.Left + rect.Width / 2 + radius, rect.Bottom + radius),
                                                        RectangleF.FromLTRB(rect.Left - radius, rect.Top + rect.Height / 2 - radius, rect.Left + radius, rect.Top + rect.Height / 2 + radius),
                                                        RectangleF.FromLTRB(rect.Right - radius, rect.Top + rect.Height / 2 - radius, rect.Right + radius, rect.Top + rect.Height / 2 + radius)
                                                    });
                        }
                    }
                }
            }
        }

        private void HandleMouseDrag()
        {
            // Presses are ignored while disabled or with an empty list. Each subscription to a
            // FromEventPattern sequence attaches its own handler, so every Subscribe here,
            // including each one on mouseDown, adds another event handler. Handlers run in the
            // order they were attached.
            var onMouseDown = from arg in
                              Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(handler => MouseDown += handler,
                                                                                             handler => MouseDown -= handler)
                              where Enabled && WatermarksSource.Count > 0
                              select arg.EventArgs;

            var onMouseUp = from arg in
                            Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(handler => MouseUp += handler,
                                                                                           handler => MouseUp -= handler)
                            where Enabled
                            select arg.EventArgs;

            var onMouseMove = from arg in
                              Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(handler => MouseMove += handler,
                                                                                             handler => MouseMove -= handler)
                              where Enabled
                              select arg.EventArgs;
            
            // Hit test for a left press. It yields the watermark to act on, the press point, which
            // part of the current watermark was hit, and that watermark's pixel rectangle at press
            // time. Each subscriber below runs this projection separately, in attach order. The
            // drag subscriber runs after the one that changes Position, so a click that selects
            // another watermark is tested again against it and can start a move in the same press.
            var mouseDown = (from args in onMouseDown
                             where args.Button == MouseButtons.Left
                             select args.Location)
                .Select(point =>
                        {
                            //选择框
                            Watermark watermarkCurrent = null;
                            // The current watermark counts only if Position is accepted and the
                            // item is an enabled Watermark with a non-empty rectangle. Otherwise
                            // the press is matched only by containment further down.
                            if (WatermarksSource.Position.IsClampNeq(-1, WatermarksSource.Count))
                            {
                                var watermark = WatermarksSource.Current as Watermark;
                                if (watermark != null && watermark.Enabled && !watermark.Rectangle.IsEmpty)
                                {
                                    watermarkCurrent = watermark;
                                }
                            }

                            // Pixel rectangles here are taken against ClientRectangle, with the
                            // same fit-to-ReferenceSize mapping used for painting.
                            var rcInner = (RectangleF) ClientRectangle;
                            var watermarks = WatermarksSource.OfType<Watermark>()
                                                             .Where(watermark => watermark.Enabled && !watermark.Rectangle.IsEmpty)
                                                             .Select(watermark =>
                                                                     {
                                                                         RectangleF referenceRect;
                                                                         if (watermark.ReferenceSize.IsEmpty)
                                                                         {
                                                                             referenceRect = rcInner;
                                                                         }
                                                                         else
                                                                         {
                                                                             var referenceSize = watermark.ReferenceSize;

                                                                             var scale = rcInner.Width / referenceSize.Width;
                                                                             var scaleY = rcInner.Height / referenceSize.Height;
                                                                             if (scale < scaleY)
                                                                             {
                                                                                 referenceRect = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - referenceSize.Height * scale) / 2,
                                                                                                                rcInner.Width, referenceSize.Height * scale);
                                                                             }
                                                                             else
                                                                             {
                                                                                 referenceRect = new RectangleF(rcInner.Left + (rcInner.Width - referenceSize.Width * scaleY) / 2,
                                                                                                                rcInner.Top, referenceSize.Width * scaleY, rcInner.Height);
                                                                             }
                                                                         }

                                                                         var rectangle = new RectangleF(watermark.Rectangle.Left * referenceRect.Width + referenceRect.Left,
                                                                                                        watermark.Rectangle.Top * referenceRect.Height + referenceRect.Top,
                                                                                                        watermark.Rectangle.Width * referenceRect.Width,
                                                                                                        watermark.Rectangle.Height * referenceRect.Height);

                                                                         return new
                                                                                {
                                                                                    watermark, rectangle
                                                                                };
                                                                     })
                                                             .ToArray();

                            // Splits the list around the current watermark. postWatermarks holds
                            // the items before it, nearest first, and preWatermarks the items
                            // after it, last first. With no current watermark neither TakeWhile
                            // stops, so both hold the whole list reversed; reversing them again in
                            // the fallback restores list order, topmost first.
                            var postWatermarks = watermarks.TakeWhile(arg => arg.watermark != watermarkCurrent).Reverse().ToArray();
                            var preWatermarks = watermarks.Reverse().TakeWhile(arg => arg.watermark != watermarkCurrent).ToArray();
                            // Null when there is no current watermark, since every projected item
                            // has a non-null watermark.
                            var result = watermarks.FirstOrDefault(arg => arg.watermark == watermarkCurrent);

                            var hittest = NativeMethods.HitTests.HTNOWHERE;
                            Watermark watermarkSelect = null;
                            var rectSelect = RectangleF.Empty;

                            if (result != null)
                            {
                                var rect = result.rectangle;
                                // Grip zones extend EdgeThickness both inside and outside each
                                // edge. Right is tested before left and bottom before top, so on a
                                // watermark narrower or shorter than twice EdgeThickness the right
                                // or bottom grip wins. Example: rectangle 100..200 by 100..150,
                                // EdgeThickness 6: a press at (203, 120) gives HTRIGHT, and one at
                                // (150, 120) gives HTCLIENT, a move.
                                if (point.X >= rect.Right + EdgeThickness.Right)
                                {
                                }
                                else if (point.X >= rect.Right - EdgeThickness.Right)
                                {
                                    if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                    {
                                    }
                                    else if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                    {
                                        hittest = NativeMethods.HitTests.HTBOTTOMRIGHT;
                                    }
                                    else if (point.Y < rect.Top - EdgeThickness.Top)
                                    {
                                    }
                                    else if (point.Y < rect.Top + EdgeThickness.Top)
                                    {
                                        hittest = NativeMethods.HitTests.HTTOPRIGHT;
                                    }
                                    else
                                    {
                                        hittest = NativeMethods.HitTests.HTRIGHT;
                                    }
                                }
                                else if (point.X < rect.Left - EdgeThickness.Left)
                                {
                                }
                                else if (point.X < rect.Left + EdgeThickness.Left)
                                {
                                    if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                    {
                                    }
                                    else if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                    {
                                        hittest = NativeMethods.HitTests.HTBOTTOMLEFT;
                                    }
                                    else if (point.Y < rect.Top - EdgeThickness.Top)
                                    {
                                    }
                                    else if (point.Y < rect.Top + EdgeThickness.Top)
                                    {
                                        hittest = NativeMethods.HitTests.HTTOPLEFT;
                                    }
                                    else
                                    {
                                        hittest = NativeMethods.HitTests.HTLEFT;
                                    }
                                }
                                else
                                {
                                    if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                    {
                                    }
                                    else if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                    {
                                        hittest = NativeMethods.HitTests.HTBOTTOM;
                                    }
                                    else if (point.Y < rect.Top - EdgeThickness.Top)
                                    {
                                    }
                                    else if (point.Y < rect.Top + EdgeThickness.Top)
                                    {
                                        hittest = NativeMethods.HitTests.HTTOP;
                                    }
                                    else
                                    {
                                        hittest = NativeMethods.HitTests.HTCLIENT;
                                    }
                                }

                                // A grip or the interior of the current watermark keeps it as the
                                // target, ahead of any watermark painted above it.
                                if (hittest != NativeMethods.HitTests.HTNOWHERE)
                                {
                                    watermarkSelect = result.watermark;
                                    rectSelect = result.rectangle;
                                }
                            }

                            // Otherwise the press goes to the first other watermark, in list
                            // order, whose rectangle contains the point. Hittest stays HTNOWHERE,
                            // which the selection subscriber treats as a request to select rather
                            // than drag.
                            if (watermarkSelect == null)
                            {
                                var enter = from arg in postWatermarks.Reverse()
                                                                      .Concat(preWatermarks.Reverse())
                                            where arg.rectangle.Contains(point)
                                            select arg;

                                result = enter.FirstOrDefault();
                                if (result != null)
                                {
                                    watermarkSelect = result.watermark;
                                    rectSelect = result.rectangle;
                                }
                            }

                            // OldTarget is the pixel rectangle of the chosen watermark, which the
                            // drag handler offsets by the mouse movement. When nothing is hit,
                            // ToSelect is null and OldTarget is empty.
                            return new
                                   {
                                       ToSelect = watermarkSelect,
                                       Point = point,
                                       Hittest = hittest,
                                       OldTarget = rectSelect
                                   };
                        });

            // Only left-button releases and left-button moves matter for dragging. Moves with no
            // button pressed drive the cursor instead.
            var ptMouseLeftUp = from args in onMouseUp
                                where args.Button == MouseButtons.Left
                                select args.Location;

            var ptMouseLeftMove = from args in onMouseMove
                                  where args.Button == MouseButtons.Left
                                  select args.Location;
            
            //无须解除订阅
            mouseDown.Subscribe(arg => _draggingSubject.OnNext(true), _cancelSubscribe.Token);
            // Each left press that passes the mouse-down filter reports true, even when nothing is
            // hit, and each left release while Enabled reports false.
            ptMouseLeftUp.Subscribe(arg => _draggingSubject.OnNext(false), _cancelSubscribe.Token);

            // A press on a watermark other than the current one, with no grip hit, makes it
            // current. The PositionChanged handler then syncs the parent source and repaints.
            mouseDown.Where(arg => arg.ToSelect != null
                                && arg.Hittest == NativeMethods.HitTests.HTNOWHERE)
                     .Subscribe(arg => WatermarksSource.Position = WatermarksSource.IndexOf(arg.ToSelect), _cancelSubscribe.Token);
            //无须解除订阅
            onMouseMove.Where(args => WatermarksSource.Count <= 0)
                       .ObserveOn(new ControlSchedulerEx(this))
                       .Subscribe(args => ResetCursor(), _cancelSubscribe.Token);
            //无须解除订阅
            onMouseMove.Where(args => WatermarksSource.Count > 0 && args.Button == MouseButtons.None)
                       .Select(args => args.Location)
                       .ObserveOn(new ControlSchedulerEx(this))
                       .Subscribe(point =>
                                  {
                                      // Hover feedback repeats the press hit test: the same
                                      // current-watermark rule, pixel mapping and grip zones. The
                                      // cursor shown therefore matches the action a press would
                                      // start, as long as both copies are kept in step.
                                      Watermark watermarkCurrent = null;
                                      if (WatermarksSource.Position.IsClampNeq(-1, WatermarksSource.Count))
                                      {
                                          var watermark = WatermarksSource.Current as Watermark;
                                          if (watermark != null && watermark.Enabled && !watermark.Rectangle.IsEmpty)
                                          {
                                              watermarkCurrent = watermark;
                                          }
                                      }

                                      var rcInner = (RectangleF) ClientRectangle;

                                      var watermarks = WatermarksSource.OfType<Watermark>()
                                                                       .Where(watermark => watermark.Enabled && !watermark.Rectangle.IsEmpty)
                                                                       .Select(watermark =>
                                                                               {
                                                                                   RectangleF referenceRect;
                                                                                   if (watermark.ReferenceSize.IsEmpty)
                                                                                   {
                                                                                       referenceRect = rcInner;
                                                                                   }
                                                                                   else
                                                                                   {
                                                                                       var referenceSize = watermark.ReferenceSize;

                                                                                       var scale = rcInner.Width / referenceSize.Width;
                                                                                       var scaleY = rcInner.Height / referenceSize.Height;
                                                                                       if (scale < scaleY)
                                                                                       {
                                                                                           referenceRect = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - referenceSize.Height * scale) / 2,
                                                                                                                          rcInner.Width, referenceSize.Height * scale);
                                                                                       }
                                                                                       else
                                                                                       {
                                                                                           referenceRect = new RectangleF(rcInner.Left + (rcInner.Width - referenceSize.Width * scaleY) / 2,
                                                                                                                          rcInner.Top, referenceSize.Width * scaleY, rcInner.Height);
                                                                                       }
                                                                                   }

                                                                                   var rectangle = new RectangleF(watermark.Rectangle.Left * referenceRect.Width + referenceRect.Left,
                                                                                                                  watermark.Rectangle.Top * referenceRect.Height + referenceRect.Top,
                                                                                                                  watermark.Rectangle.Width * referenceRect.Width,
                                                                                                                  watermark.Rectangle.Height * referenceRect.Height);

                                                                                   return new
                                                                                          {
                                                                                              watermark, rectangle
                                                                                          };
                                                                               })
                                                                       .ToArray();

                                      var postWatermarks = watermarks.TakeWhile(arg => arg.watermark != watermarkCurrent).Reverse().ToArray();
                                      var preWatermarks = watermarks.Reverse().TakeWhile(arg => arg.watermark != watermarkCurrent).ToArray();
                                      var result = watermarks.FirstOrDefault(arg => arg.watermark == watermarkCurrent);

                                      // With no current watermark nothing below runs, and the
                                      // cursor keeps its last shape.
                                      if (result != null)
                                      {
                                          // Outside the current watermark and its grip band, the
                                          // cursor becomes a hand over any other watermark;
                                          // elsewhere it is reset. Watermarks after the current
                                          // one lose the area it covers, and those before it count
                                          // in full.
                                          var rect = result.rectangle;
                                          //未命中当前水印，出现在两边
                                          if (!RectangleF.FromLTRB(rect.Left - EdgeThickness.Left, rect.Top - EdgeThickness.Top,
                                                                   rect.Right + EdgeThickness.Right, rect.Bottom + EdgeThickness.Bottom)
                                                         .Contains(point))
                                          {
                                              // Both regions start empty and grow by union.
                                              // Aggregate returns the same Region it was seeded
                                              // with, so the using blocks free everything that was
                                              // allocated.
                                              using (var postClickRegion = postWatermarks.Aggregate(new Region(Rectangle.Empty),
                                                                                                    (region, arg) =>
                                                                                                    {
                                                                                                        region.Union(arg.rectangle);
                                                                                                        return region;
                                                                                                    }))
                                              using (var preClickRegion = preWatermarks.Aggregate(new Region(Rectangle.Empty),
                                                                                                  (region, arg) =>
                                                                                                  {
                                                                                                      region.Union(arg.rectangle);
                                                                                                      return region;
                                                                                                  }))
                                              {
                                                  preClickRegion.Exclude(rect);
                                                  preClickRegion.Union(postClickRegion);
                                                  if (preClickRegion.IsVisible(point))
                                                  {
                                                      //在水印外可拖动的地方
                                                      Cursor = Cursors.Hand;
                                                      return;
                                                  }
                                                  ResetCursor();
                                                  return;
                                              }
                                          }

                                          // From here the order and bounds match the press hit
                                          // test. Corners give diagonal cursors: NWSE for
                                          // bottom-right and top-left, NESW for top-right and
                                          // bottom-left. Sides give WE or NS, the interior gives
                                          // SizeAll, and points just beyond the band reset the
                                          // cursor.
                                          if (point.X >= rect.Right + EdgeThickness.Right)
                                          {
                                              ResetCursor();
                                              return;
                                          }

                                          if (point.X >= rect.Right - EdgeThickness.Right)
                                          {
                                              if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                              {
                                                  ResetCursor();
                                                  return;
                                              }

                                              if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                              {
                                                  Cursor = Cursors.SizeNWSE;
                                                  return;
                                              }

                                              if (point.Y < rect.Top - EdgeThickness.Top)
                                              {
                                                  ResetCursor();
                                                  return;
                                              }

                                              if (point.Y < rect.Top + EdgeThickness.Top)
                                              {
                                                  Cursor = Cursors.SizeNESW;
                                                  return;
                                              }

                                              Cursor = Cursors.SizeWE;
                                              return;
                                          }

                                          if (point.X < rect.Left - EdgeThickness.Left)
                                          {
                                              ResetCursor();
                                              return;
                                          }

                                          if (point.X < rect.Left + EdgeThickness.Left)
                                          {
                                              if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                              {
                                                  ResetCursor();
                                                  return;
                                              }

                                              if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                              {
                                                  Cursor = Cursors.SizeNESW;
                                                  return;
                                              }

                                              if (point.Y < rect.Top - EdgeThickness.Top)
                                              {
                                                  ResetCursor();
                                                  return;
                                              }

                                              if (point.Y < rect.Top + EdgeThickness.Top)
                                              {
                                                  Cursor = Cursors.SizeNWSE;
                                                  return;
                                              }

                                              Cursor = Cursors.SizeWE;
                                              return;
                                          }

                                          if (point.Y >= rect.Bottom + EdgeThickness.Bottom)
                                          {
                                              ResetCursor();
                                              return;
                                          }

                                          if (point.Y >= rect.Bottom - EdgeThickness.Bottom)
                                          {
                                              Cursor = Cursors.SizeNS;
                                              return;
                                          }

                                          if (point.Y < rect.Top - EdgeThickness.Top)
                                          {
                                              ResetCursor();
                                              return;
                                          }

                                          if (point.Y < rect.Top + EdgeThickness.Top)
                                          {
                                              Cursor = Cursors.SizeNS;
                                              return;
                                          }

                                          Cursor = Cursors.SizeAll;
                                      }
                                  }, _cancelSubscribe.Token);

            // Drag pipeline for presses that hit a grip or the interior of an enabled watermark.
            // StartWith and Zip pair each left-button move with the one before it, starting from
            // the press point, and TakeUntil ends the pairs at the left release. Zip subscribes
            // ptMouseLeftMove twice, adding two MouseMove handlers for the length of the drag.
            // Only Next is used.
            mouseDown.Where(arg => arg.ToSelect != null && arg.ToSelect.Enabled
                                && arg.Hittest != NativeMethods.HitTests.HTNOWHERE)
                     .SelectMany(ptDown => ptMouseLeftMove.StartWith(ptDown.Point).Zip(ptMouseLeftMove, (prev, next) => new
                                                                                                                        {
                                                                                                                            Prev = prev,
                                                                                                                            Next = next
                                                                                                                        })
                                                          .TakeUntil(ptMouseLeftUp), (down, move) => new
                                                                                                     {
                                                                                                         Down = down,
                                                                                                         Move = move
                                                                                                     })
                     //无须解除订阅
                     .Subscribe(arg =>
                                {
                                    // OldTarget is the press-time pixel rectangle. Adding the
                                    // total offset since the press gives ptMove, the new top-left,
                                    // and ptMove2, the new bottom-right, so each moving edge comes
                                    // from the press position rather than from the previous step.
                                    var rect = arg.Down.OldTarget;

                                    var ptMove = rect.Location + (Size) (arg.Move.Next - (Size) arg.Down.Point);
                                    var ptMove2 = ptMove + rect.Size;

                                    var watermark = arg.Down.ToSelect;

                                    // The current pixel rectangle is recomputed from the stored
                                    // fractions, which earlier steps of this drag have already
                                    // updated. Its edges are kept for whatever the hit zone does
                                    // not move.
                                    var rcInner = (RectangleF) ClientRectangle;
                                    RectangleF referenceRect;
                                    if (watermark.ReferenceSize.IsEmpty)
                                    {
                                        referenceRect = rcInner;
                                    }
                                    else
                                    {
                                        var referenceSize = watermark.ReferenceSize;

                                        var scale = rcInner.Width / referenceSize.Width;
                                        var scaleY = rcInner.Height / referenceSize.Height;
                                        if (scale < scaleY)
                                        {
                                            referenceRect = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - referenceSize.Height * scale) / 2,
                                                                           rcInner.Width, referenceSize.Height * scale);
                                        }
                                        else
                                        {
                                            referenceRect = new RectangleF(rcInner.Left + (rcInner.Width - referenceSize.Width * scaleY) / 2,
                                                                           rcInner.Top, referenceSize.Width * scaleY, rcInner.Height);
                                        }
                                    }

                                    var rectangle = new RectangleF(watermark.Rectangle.Left * referenceRect.Width + referenceRect.Left,
                                                                   watermark.Rectangle.Top * referenceRect.Height + referenceRect.Top,
                                                                   watermark.Rectangle.Width * referenceRect.Width,
                                                                   watermark.Rectangle.Height * referenceRect.Height);

                                    var rectLeft = rectangle.Left;
                                    var rectTop = rectangle.Top;
                                    var rectRight = rectangle.Right;
                                    var rectBottom = rectangle.Bottom;

                                    // Bounds for moving and resizing: the client area or, when
                                    // OutSize is set, the largest centred area with OutSize's
                                    // aspect ratio, found the same way as referenceRect.
                                    var rectOutsize = rcInner;
                                    if (!OutSize.IsEmpty)
                                    {
                                        var size = OutSize;

                                        var scale = rcInner.Width / size.Width;
                                        var scaleY = rcInner.Height / size.Height;
                                        if (scale < scaleY)
                                        {
                                            rectOutsize = new RectangleF(rcInner.Left, rcInner.Top + (rcInner.Height - size.Height * scale) / 2,
                                                                         rcInner.Width, size.Height * scale);
                                        }
                                        else
                                        {
                                            rectOutsize = new RectangleF(rcInner.Left + (rcInner.Width - size.Width * scaleY) / 2,
                                                                         rcInner.Top, size.Width * scaleY, rcInner.Height);
                                        }
                                    }

                                    switch (arg.Down.Hittest)
                                    {
                                        // A move keeps the size and clamps the top-left so the
                                        // whole rectangle stays in bounds. Example: bounds 0..800
                                        // wide, a 200-wide rectangle and ptMove.X of 780 give
                                        // Min(780, 600) = 600, so the left edge stops at 600.
                                        case NativeMethods.HitTests.HTCLIENT:
                                            rectLeft = Math.Max(rectOutsize.Left, Math.Min(ptMove.X, rectOutsize.Right - rectangle.Width));
                                            rectTop = Math.Max(rectOutsize.Top, Math.Min(ptMove.Y, rectOutsize.Bottom - rectangle.Height));
                                            rectRight = rectLeft + rectangle.Width;
                                            rectBottom = rectTop + rectangle.Height;
                                            break;
                                        // Edge and corner cases move only the grabbed edges. A
                                        // left or top edge stops at the outer bound and at MinSize
                                        // short of the opposite edge. A right or bottom edge stops
                                        // at MinSize beyond the opposite edge and at the outer
                                        // bound. Example: right edge 200, MinSize 9 and ptMove.X
                                        // 48 give Max(0, Min(48, 191)) = 48.
                                        case NativeMethods.HitTests.HTLEFT:
                                            rectLeft = Math.Max(rectOutsize.Left, Math.Min(ptMove.X, rectangle.Right - MinSize.Width));
                                            break;
                                        case NativeMethods.HitTests.HTRIGHT:
                                            rectRight = Math.Max(rectangle.Left + MinSize.Width, Math.Min(ptMove2.X, rectOutsize.Right));
                                            break;
                                        case NativeMethods.HitTests.HTTOP:
                                            rectTop = Math.Max(rectOutsize.Top, Math.Min(ptMove.Y, rectangle.Bottom - MinSize.Height));
                                            break;
                                        case NativeMethods.HitTests.HTTOPLEFT:
                                            rectLeft = Math.Max(rectOutsize.Left, Math.Min(ptMove.X, rectangle.Right - MinSize.Width));
                                            rectTop = Math.Max(rectOutsize.Top, Math.Min(ptMove.Y, rectangle.Bottom - MinSize.Height));
                                            break;
                                        case NativeMethods.HitTests.HTTOPRIGHT:
                                            rectTop = Math.Max(rectOutsize.Top, Math.Min(ptMove.Y, rectangle.Bottom - MinSize.Height));
                                            rectRight = Math.Max(rectangle.Left + MinSize.Width, Math.Min(ptMove2.X, rectOutsize.Right));
                                            break;
                                        case NativeMethods.HitTests.HTBOTTOM:
                                            rectBottom = Math.Max(rectangle.Top + MinSize.Height, Math.Min(ptMove2.Y, rectOutsize.Bottom));
                                            break;
                                        case NativeMethods.HitTests.HTBOTTOMLEFT:
                                            rectLeft = Math.Max(rectOutsize.Left, Math.Min(ptMove.X, rectangle.Right - MinSize.Width));
                                            rectBottom = Math.Max(rectangle.Top + MinSize.Height, Math.Min(ptMove2.Y, rectOutsize.Bottom));
                                            break;
                                        case NativeMethods.HitTests.HTBOTTOMRIGHT:
                                            rectRight = Math.Max(rectangle.Left + MinSize.Width, Math.Min(ptMove2.X, rectOutsize.Right));
                                            rectBottom = Math.Max(rectangle.Top + MinSize.Height, Math.Min(ptMove2.Y, rectOutsize.Bottom));
                                            break;
                                    }

                                    rectangle = RectangleF.FromLTRB(rectLeft, rectTop, rectRight, rectBottom);
                                    watermark.IsSetRectangle = true;
                                    // Converts back to fractions of referenceRect. Position is
                                    // clamped to 0..1, and width and height to between 2 pixels
                                    // and the full reference size; the two are clamped separately.
                                    // Example: referenceRect (0, 75, 800, 450) and pixels (48,
                                    // 100)-(200, 150) give 0.06, 0.0556, 0.19 and 0.111.
                                    watermark.Rectangle = new RectangleF(((rectangle.Left - referenceRect.Left) / referenceRect.Width).Clamp(0, 1),
                                                                         ((rectangle.Top - referenceRect.Top) / referenceRect.Height).Clamp(0, 1),
                                                                         (rectangle.Width / referenceRect.Width).Clamp(2 / referenceRect.Width, 1),
                                                                         (rectangle.Height / referenceRect.Height).Clamp(2 / referenceRect.Height, 1));
                                }, _cancelSubscribe.Token);
        }

        #endregion

        // ReSharper disable All
        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private IContainer components = null;

        /// <summary>
        /// Designer-style setup: a borderless, double-buffered window with no control box, icon or
        /// taskbar button, autoscaled by DPI from a 192-dpi design. The constructor later replaces
        /// its size with the parent's window rectangle.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();

            // 
            // WatermarkMask
            // 
            AutoScaleDimensions = new SizeF(192F, 192F);
            AutoScaleMode = AutoScaleMode.Dpi;

            ClientSize = new Size(274, 229);
            ControlBox = false;
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.None;

            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FormPlayerWatermarkMask";
            ShowIcon = false;
            ShowInTaskbar = false;
            Text = "PlayerWatermarkMask";

            ResumeLayout(false);
        }

        #endregion
    }
}
