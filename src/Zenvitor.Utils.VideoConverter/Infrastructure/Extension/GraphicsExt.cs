/*
 * Extension methods for System.Drawing that draw rounded rectangles with an optional shadow, fill
 * and two borders, and build rounded-corner paths. Others push a bitmap onto a layered window,
 * place images centered or fitted, and find a font size whose measured text width matches a
 * target. DrawRoundRectangle works from one rectangle that it shrinks as each layer is drawn, and
 * it builds every outline through the CreateRoundPath overloads, which all end in the
 * RectangleF/ArcRadiusF version. DrawDriverString and the ImageAttributes DrawImage call GDI+
 * directly through native handles read by reflection from the managed wrappers, then pass the
 * returned status back to Graphics' own error check.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Microsoft.CSharp.RuntimeBinder;
using NativeMethods = Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    public static class GraphicsExt
    {
        /// <summary>
        /// Cached reflection handles to non-public members of System.Drawing types: the native GDI+
        /// handle fields of Graphics, Font, Brush, Matrix, Image and ImageAttributes, and the
        /// instance method Graphics uses to act on a GDI+ status. They are looked up once and then
        /// read by the methods that call GDI+ flat functions directly.
        /// </summary>
        private static readonly MethodInfo PtrCheckErrorStatus = typeof(Graphics).GetMethod("CheckErrorStatus", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeGraphics = typeof(Graphics).GetField("nativeGraphics", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeFont = typeof(Font).GetField("nativeFont", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeBrush = typeof(Brush).GetField("nativeBrush", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeMatrix = typeof(Matrix).GetField("nativeMatrix", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeImage = typeof(Image).GetField("nativeImage", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly FieldInfo PtrNativeImageAttributes = typeof(ImageAttributes).GetField("nativeImageAttributes", BindingFlags.Instance | BindingFlags.NonPublic);

        /// <summary>
        /// Corner radii above 0 but not above this value get a zero-length line at the corner point
        /// instead of an arc, while the straight edges still start and end at the radius offset.
        /// </summary>
        private const float MinCornerRadius = 1.99999f;

        /// <summary>
        /// Draws up to four layers in order (shadow ring, background fill, outer border, inner
        /// border), each inside the rectangle left by the one before. Returns without drawing for a
        /// null Graphics or an empty rectangle. The brush and pens are cloned, so widths can be set
        /// without touching the caller's objects.
        /// </summary>
        public static void DrawRoundRectangle(this Graphics g, RoundRectangleArgs arg)
        {
            #region --> Check Validation <--

            if (g == null || arg.Rectangle.IsEmpty) return;
            // Non-positive scales fall back to 1, and the corrected values are written back into
            // arg, so the caller's object keeps them.
            arg.ScaleX = arg.ScaleX <= 0 ? 1 : arg.ScaleX;
            arg.ScaleY = arg.ScaleY <= 0 ? 1 : arg.ScaleY;

            #endregion

            var rectangle = arg.Rectangle;
            var pixelOffsetMode = g.PixelOffsetMode;

            // Half pixel offset applies to the shadow and background only; the saved mode is
            // restored before the borders are stroked.
            g.PixelOffsetMode = PixelOffsetMode.Half;

            #region --> Draw Shadow <--

            if (arg.DrawShadow)
            {
                // Inner edge of the shadow ring: the rectangle inset by ShadowWidth times each
                // scale.
                RectangleF rDestInner = rectangle;
                rDestInner.Inflate(-arg.ShadowWidth * arg.ScaleX, -arg.ShadowWidth * arg.ScaleY);
                // Outer path radii are the corner radii times RadiusFactor (non-positive treated
                // as 1) plus ShadowWidth, so the outer curve runs roughly parallel to the inner
                // one, which uses the plain CornerRadius.
                using (var outer = CreateRoundPath(rectangle, new ArcRadiusF(
                            arg.CornerRadius.LeftTop * (arg.RadiusFactor <= 0 ? 1 : arg.RadiusFactor) + arg.ShadowWidth,
                            arg.CornerRadius.RightTop * (arg.RadiusFactor <= 0 ? 1 : arg.RadiusFactor) + arg.ShadowWidth,
                            arg.CornerRadius.LeftBottom * (arg.RadiusFactor <= 0 ? 1 : arg.RadiusFactor) + arg.ShadowWidth,
                            arg.CornerRadius.RightBottom * (arg.RadiusFactor <= 0 ? 1 : arg.RadiusFactor) + arg.ShadowWidth),
                            arg.ScaleX, arg.ScaleY))
                using (var inner = CreateRoundPath(rDestInner, arg.CornerRadius, arg.ScaleX, arg.ScaleY))
                using (var region = new Region(outer))
                {
                    // Removing the inner path leaves only the ring, so the gradient is not painted
                    // under the background.
                    region.Exclude(inner);
                    // The gradient runs from ShadowColorOuter at the outer path to
                    // ShadowColorInner toward the center. FocusScales size the inner area that
                    // takes the center color from the rectangle shrunk by twice ShadowWidth; for
                    // example, width 100 with ShadowWidth 5 gives a focus scale of 0.9.
                    using (var brush = new PathGradientBrush(outer)
                    {
                        CenterPoint = new PointF(rectangle.Width / 2, rectangle.Height / 2),
                        FocusScales = new PointF((rectangle.Width - 2f * arg.ShadowWidth) / rectangle.Width, (rectangle.Height - 2f * arg.ShadowWidth) / rectangle.Height),
                        InterpolationColors = new ColorBlend()
                        {
                            Positions = new float[] { 0, 1 },
                            Colors = new Color[] { arg.ShadowColorOuter, arg.ShadowColorInner }
                        }
                    })
                    { g.FillRegion(brush, region); }
                }

                // Later layers are placed inside the shadow.
                rectangle.Inflate(-arg.ShadowWidth * arg.ScaleX, -arg.ShadowWidth * arg.ScaleY);
            }
            #endregion
            #region --> Draw Background <--

            if (arg.DrawBackground)
            {
                using (var brush = (Brush)arg.BackgroundBrush.Clone())
                {
                    if (brush != null)
                    {
                        using (var path = CreateRoundPath(rectangle, arg.CornerRadius, arg.ScaleX, arg.ScaleY))
                        { g.FillPath(brush, path); }
                    }
                }
            }

            #endregion

            g.PixelOffsetMode = pixelOffsetMode;

            #region --> Draw Border <--

            if (arg.DrawBorder)
            {
                var cornerRadius = arg.CornerRadius;
                // The pen width is scaled by ScaleX only, and that value is used in both
                // directions.
                var borderWidth = arg.BorderPen.Width * arg.ScaleX;
                // Widths over 1 are pulled inward so the stroke stays within the rectangle instead
                // of straddling its edge. Example: width 3 at scale 1 gives offset -1, so the
                // rectangle is inflated by -1.5 on each side and every radius shrinks by 1.
                if (borderWidth > 1)
                {
                    // Draw inside
                    var borderOffset = (1 - borderWidth) / 2;
                    rectangle.Inflate(borderOffset - arg.ScaleX / 2, borderOffset - arg.ScaleX / 2);
                    cornerRadius = new ArcRadiusF(
                        cornerRadius.LeftTop + borderOffset,
                        cornerRadius.RightTop + borderOffset,
                        cornerRadius.LeftBottom + borderOffset,
                        cornerRadius.RightBottom + borderOffset);
                }
                using (var pen = (Pen)arg.BorderPen.Clone())
                {
                    if (pen != null)
                    {
                        pen.Width = borderWidth;
                        using (var path = CreateRoundPath(rectangle, cornerRadius, arg.ScaleX, arg.ScaleY))
                        {
                            g.DrawPath(pen, path);
                            // Shrinks by the full pen width so the inner border is drawn inside
                            // this one.
                            rectangle.Inflate(-pen.Width, -pen.Width);
                        }
                    }
                }
            }

            #endregion
            #region --> Draw Inner Border <--

            // Same steps as the outer border, using InnerBorderPen and the rectangle already
            // reduced by the outer border.
            if (arg.DrawInnerBorder)
            {
                var cornerRadius = arg.CornerRadius;
                var borderWidth = arg.InnerBorderPen.Width * arg.ScaleX;
                if (borderWidth > 1)
                {
                    // Draw inside
                    var borderOffset = (1 - borderWidth) / 2;
                    rectangle.Inflate(borderOffset - arg.ScaleX / 2, borderOffset - arg.ScaleX / 2);
                    cornerRadius = new ArcRadiusF(
                        cornerRadius.LeftTop + borderOffset,
                        cornerRadius.RightTop + borderOffset,
                        cornerRadius.LeftBottom + borderOffset,
                        cornerRadius.RightBottom + borderOffset);
                }
                using (var pen = (Pen)arg.InnerBorderPen.Clone())
                {
                    if (pen != null)
                    {
                        pen.Width = borderWidth;
                        using (var path = CreateRoundPath(rectangle, cornerRadius, arg.ScaleX, arg.ScaleY))
                        {
                            g.DrawPath(pen, path);
                            rectangle.Inflate(-pen.Width, -pen.Width);
                        }
                    }
                }
            }

            #endregion
        }

        /// <summary>
        /// These overloads convert Rectangle to RectangleF, an integer or single radius to
        /// ArcRadiusF, or ArcRadius to ArcRadiusF, and all forward to the RectangleF/ArcRadiusF
        /// version.
        /// </summary>
        public static GraphicsPath CreateRoundPath(this Rectangle rectangle, int allRadius, float scaleX = 1, float scaleY = 1)
        { return ((RectangleF)rectangle).CreateRoundPath((float)allRadius, scaleX, scaleY); }

        public static GraphicsPath CreateRoundPath(this Rectangle rectangle, ArcRadius arcRadius, float scaleX = 1, float scaleY = 1)
        { return ((RectangleF)rectangle).CreateRoundPath(arcRadius, scaleX, scaleY); }

        public static GraphicsPath CreateRoundPath(this Rectangle rectangle, ArcRadiusF arcRadius, float scaleX = 1, float scaleY = 1)
        { return ((RectangleF)rectangle).CreateRoundPath(arcRadius, scaleX, scaleY); }

        public static GraphicsPath CreateRoundPath(this RectangleF rectangle, float allRadius, float scaleX = 1, float scaleY = 1)
        { return rectangle.CreateRoundPath(new ArcRadiusF(allRadius), scaleX, scaleY); }

        public static GraphicsPath CreateRoundPath(this RectangleF rectangle, ArcRadius arcRadius, float scaleX = 1, float scaleY = 1)
        { return rectangle.CreateRoundPath((ArcRadiusF)arcRadius, scaleX, scaleY); }

        /// <summary>
        /// Builds a closed figure clockwise from the left-top corner, following each corner arc or
        /// point with the straight edge to the next corner. Radii are multiplied by scaleX
        /// horizontally and scaleY vertically, so unequal scales give elliptical corners. Example:
        /// rectangle (0,0,100,50) with all radii 10 at scale 1 gives a left-top arc in box
        /// (0,0,20,20) from 180° sweeping 90°, then a top edge from x=10 to x=90.
        /// </summary>
        public static GraphicsPath CreateRoundPath(this RectangleF rectangle, ArcRadiusF arcRadius, float scaleX = 1, float scaleY = 1)
        {

            var path = new GraphicsPath();

            #region --> Check Validation <--

            // An empty rectangle yields an empty path, which the caller still owns and must
            // dispose.
            if (rectangle.IsEmpty) return path;

            // Empty radii give a plain rectangle figure.
            if (arcRadius.IsEmpty)
            {
                path.AddRectangle(rectangle);
                return path;
            }

            // Each radius is clamped between 0 and float.MaxValue before use.
            arcRadius = new ArcRadiusF(
                arcRadius.LeftTop.Clamp(0, float.MaxValue),
                arcRadius.RightTop.Clamp(0, float.MaxValue),
                arcRadius.LeftBottom.Clamp(0, float.MaxValue),
                arcRadius.RightBottom.Clamp(0, float.MaxValue));

            // Non-positive scales fall back to 1.
            scaleX = scaleX <= 0 ? 1 : scaleX;
            scaleY = scaleY <= 0 ? 1 : scaleY;

            #endregion

            #region --> Left Top Corner <--

            if (arcRadius.LeftTop > 0)
            {
                if (arcRadius.LeftTop > MinCornerRadius)
                    path.AddArc(rectangle.Left, rectangle.Top, arcRadius.LeftTop * 2 * scaleX, arcRadius.LeftTop * 2 * scaleY, 180, 90);
                else
                    path.AddLine(rectangle.Left, rectangle.Top, rectangle.Left, rectangle.Top);
            }
            path.AddLine(new PointF(rectangle.Left + arcRadius.LeftTop * scaleX, rectangle.Top), new PointF(rectangle.Right - arcRadius.RightTop * scaleX, rectangle.Top));

            #endregion
            #region --> Right Top Corner <--

            // Arc boxes for right-hand corners start 2·radius·scaleX left of Right, and those for
            // bottom corners start 2·radius·scaleY above Bottom, so each box touches the
            // rectangle's own edges.
            if (arcRadius.RightTop > 0)
            {
                if (arcRadius.RightTop > MinCornerRadius)
                    path.AddArc(rectangle.Right - arcRadius.RightTop * 2 * scaleX, rectangle.Top, arcRadius.RightTop * 2 * scaleX, arcRadius.RightTop * 2 * scaleY, 270, 90);
                else
                    path.AddLine(rectangle.Right, rectangle.Top, rectangle.Right, rectangle.Top);
            }

            path.AddLine(new PointF(rectangle.Right, rectangle.Top + arcRadius.RightTop * scaleY), new PointF(rectangle.Right, rectangle.Bottom - arcRadius.RightBottom * scaleY));

            #endregion
            #region --> Right Bottom Corner <--

            if (arcRadius.RightBottom > 0)
            {
                if (arcRadius.RightBottom > MinCornerRadius)
                    path.AddArc(rectangle.Right - arcRadius.RightBottom * 2 * scaleX, rectangle.Bottom - arcRadius.RightBottom * 2 * scaleY, arcRadius.RightBottom * 2 * scaleX, arcRadius.RightBottom * 2 * scaleY, 0, 90);
                else
                    path.AddLine(rectangle.Right, rectangle.Bottom, rectangle.Right, rectangle.Bottom);
            }

            path.AddLine(new PointF(rectangle.Right - arcRadius.RightBottom * scaleX, rectangle.Bottom), new PointF(rectangle.Left + arcRadius.LeftBottom * scaleX, rectangle.Bottom));

            #endregion
            #region --> Left Bottom Corner <--

            if (arcRadius.LeftBottom > 0)
            {
                if (arcRadius.LeftBottom > MinCornerRadius)
                    path.AddArc(rectangle.Left, rectangle.Bottom - arcRadius.LeftBottom * 2 * scaleY, arcRadius.LeftBottom * 2 * scaleX, arcRadius.LeftBottom * 2 * scaleY, 90, 90);
                else
                    path.AddLine(rectangle.Left, rectangle.Bottom, rectangle.Left, rectangle.Bottom);
            }

            path.AddLine(new PointF(rectangle.Left, rectangle.Bottom - arcRadius.LeftBottom * scaleY), new PointF(rectangle.Left, rectangle.Top + arcRadius.LeftTop * scaleY));

            #endregion

            // Closing joins the end of the left edge back to the start of the left-top arc.
            path.CloseFigure();

            return path;
        }

        /// <summary>
        /// Returns the smallest integer rectangle covering rect grown by x on the left and right
        /// and by y on the top and bottom: left and top are floored, right and bottom ceiled.
        /// Example: (0.4, 1.6, 10, 5) with x=1, y=0 gives LTRB (-1, 1, 12, 7).
        /// </summary>
        public static Rectangle ExpandRect(this RectangleF rect, float x = 0, float y = 0)
        { return Rectangle.FromLTRB(Convert.ToInt32(Math.Floor(rect.Left - x)), Convert.ToInt32(Math.Floor(rect.Top - y)), Convert.ToInt32(Math.Ceiling(rect.Right + x)), Convert.ToInt32(Math.Ceiling(rect.Bottom + y))); }

        /// <summary>
        /// Replaces the whole image of a layered window with bitmap through UpdateLayeredWindow,
        /// using per-pixel alpha. Does nothing if either argument is null, the handle is not yet
        /// created or the control is disposed.
        /// </summary>
        public static void DrawImageLayered(this Control ctrl, Bitmap bitmap)
        {

            if (ctrl == null || bitmap == null || !ctrl.IsHandleCreated || ctrl.IsDisposed) return;



            var oldBit = IntPtr.Zero;
            var hBitmap = IntPtr.Zero;
            // The screen DC and a compatible memory DC are obtained before the try block and
            // released in finally.
            var screenDC = NativeMethods.GetDC(IntPtr.Zero);
            var memDC = NativeMethods.CreateCompatibleDC(screenDC);


            try
            {

                var topLoc = new NativeMethods.POINT(0, 0);

                // The window is placed at the control's Left/Top and sized to the control; topLoc
                // is the source origin inside the memory DC.
                var location = new NativeMethods.POINT(ctrl.Left, ctrl.Top);

                var size = new NativeMethods.SIZE(ctrl.Width, ctrl.Height);

                // Source-over blending with constant alpha 255, so only the bitmap's own per-pixel
                // alpha (AlphaFormat 1, source alpha) sets transparency.
                var blend = new NativeMethods.BlendFunction
                {
                    BlendOp = 0x00,
                    BlendFlags = 0x00,
                    SourceConstantAlpha = 0xFF,
                    AlphaFormat = 0x01,
                };



                // The GDI bitmap is created with a fully transparent background color; this method
                // owns the handle and deletes it in finally.
                hBitmap = bitmap.GetHbitmap(Color.FromArgb(0));

                // The previous object is kept so it can be selected back before the bitmap is
                // deleted.
                oldBit = NativeMethods.SelectObject(memDC, hBitmap);

                NativeMethods.UpdateLayeredWindow(ctrl.Handle, screenDC, ref location, ref size, memDC, ref topLoc, 0, ref blend, NativeMethods.UpdateLayeredWindowFlags.ULW_ALPHA);

            }

            finally
            {

                if (hBitmap != IntPtr.Zero)
                {

                    // Deselect first, because a GDI bitmap still selected into a DC cannot be
                    // deleted.
                    NativeMethods.SelectObject(memDC, oldBit);

                    NativeMethods.DeleteObject(hBitmap);

                }

                NativeMethods.ReleaseDC(IntPtr.Zero, screenDC);

                NativeMethods.DeleteDC(memDC);

            }

        }

        /// <summary>
        /// Draws text with each character at its own entry in positions through
        /// GdipDrawDriverString, with an optional transform matrix. CmapLookup makes GDI+ treat
        /// text as characters mapped through the font rather than as glyph indices. Throws
        /// ArgumentNullException for any null argument except matrix.
        /// </summary>
        public static void DrawDriverString(this Graphics graphics, string text, Font font, Brush brush, PointF[] positions, Matrix matrix = null)
        {
            #region --> Check Validation <--

            if (graphics == null)
                throw new ArgumentNullException("graphics");
            if (text == null)
                throw new ArgumentNullException("text");
            if (font == null)
                throw new ArgumentNullException("font");
            if (brush == null)
                throw new ArgumentNullException("brush");
            if (positions == null)
                throw new ArgumentNullException("positions");

            #endregion

            // Native handles are read from private fields, and the dynamic cast unboxes the field
            // value into IntPtr at run time. The HandleRef wrappers keep the managed owners alive
            // during the native call.
            var graphicsPtr = (IntPtr)(dynamic)PtrNativeGraphics.GetValue(graphics);
            var fontPtr = (IntPtr)(dynamic)PtrNativeFont.GetValue(font);
            var brushPtr = (IntPtr)(dynamic)PtrNativeBrush.GetValue(brush);
            // A missing matrix is passed as a zero handle.
            var matrixPtr = matrix == null ? IntPtr.Zero : (IntPtr)(dynamic)PtrNativeMatrix.GetValue(matrix);

            var nativeStatus = NativeMethods.GdipDrawDriverString(
                new HandleRef(graphics, graphicsPtr),
                text, text.Length,
                new HandleRef(font, fontPtr),
                new HandleRef(brush, brushPtr),
                positions.Select(f => (NativeMethods.POINTF)f).ToArray(),
                NativeMethods.DriverStringOptions.CmapLookup,
                new HandleRef(matrix, matrixPtr));

            // Hands the status to Graphics' own non-public check, so a failure surfaces the same
            // way as from Graphics' built-in drawing calls.
            RuntimeExt.Invoke(PtrCheckErrorStatus, graphics, new object[] { nativeStatus });
        }

        /// <summary>
        /// Applies the scale factors that DpiEx.RefreshDpi gives for control to the graphics
        /// transform; the next overload also returns them.
        /// </summary>
        public static void ScaleTransform(this Graphics graphics, Control control)
        {
            float scaleX, scaleY;
            DpiEx.RefreshDpi(control, out scaleX, out scaleY);
            graphics.ScaleTransform(scaleX, scaleY);
        }

        public static void ScaleTransform(this Graphics graphics, Control control, out float scaleX, out float scaleY)
        {
            DpiEx.RefreshDpi(control, out scaleX, out scaleY);
            graphics.ScaleTransform(scaleX, scaleY);
        }

        /// <summary>
        /// Draws the source rectangle of image into destRect through GdipDrawImageRectRect, with no
        /// abort callback. ImageAttributes are optional and passed as a zero handle when null.
        /// </summary>
        public static void DrawImage(this Graphics graphics, Image image, RectangleF destRect, float srcX, float srcY, float srcWidth, float srcHeight, GraphicsUnit srcUnit, ImageAttributes imageAttrs)
        {


            #region --> Check Validation <--

            if (graphics == null)
                throw new ArgumentNullException("graphics");

            if (image == null)
                throw new ArgumentNullException("image");

            #endregion


            var graphicsPtr = (IntPtr)(dynamic)PtrNativeGraphics.GetValue(graphics);

            var imagePtr = (IntPtr)(dynamic)PtrNativeImage.GetValue(image);

            var status = NativeMethods.GdipDrawImageRectRect(
                new HandleRef(graphics, graphicsPtr),
                new HandleRef(image, imagePtr),
                destRect.X, destRect.Y, destRect.Width, destRect.Height,
                srcX, srcY, srcWidth, srcHeight,
                (int)srcUnit,
                new HandleRef(imageAttrs, imageAttrs == null ? IntPtr.Zero : (IntPtr)(dynamic)PtrNativeImageAttributes.GetValue(imageAttrs)),
                null, new HandleRef(null, IntPtr.Zero));

            // EMF can't be drawn with drawImageRectRectI.. workaround to getting this function to return Status.Ok
            if (status != 0 && image.RawFormat.Equals(ImageFormat.Emf))
                status = 0;


            RuntimeExt.Invoke(PtrCheckErrorStatus, graphics, new object[] { status });
        }

        /// <summary>
        /// Draws image at its own Size centered in destRect, so a larger image spills past
        /// destRect. Example: destRect (0,0,100,60) and a 40×20 image give (30,20,40,20).
        /// </summary>
        public static void DrawImageCenter(this Graphics graphics, Image image, RectangleF destRect)
        {
            #region --> Check Validation <--

            if (graphics == null)
                throw new ArgumentNullException("graphics");

            if (image == null)
                throw new ArgumentNullException("image");

            #endregion

            var size = image.Size;
            var rect = new RectangleF(new PointF(destRect.Left + (destRect.Width - size.Width) / 2f, destRect.Top + (destRect.Height - size.Height) / 2f), size);

            // When DpiEx.Scaled is set, the image is drawn into the float rectangle; otherwise it
            // is drawn with DrawImageUnscaled at the rounded position.
            if (DpiEx.Scaled)
                graphics.DrawImage(image, rect);
            else
                graphics.DrawImageUnscaled(image, Rectangle.Round(rect));
        }

        /// <summary>
        /// Scales image to fit destRect while keeping its aspect ratio, centered along the axis
        /// that has room to spare.
        /// </summary>
        public static void DrawImageZoom(this Graphics graphics, Image image, RectangleF destRect)
        {
            #region --> Check Validation <--

            if (graphics == null)
                throw new ArgumentNullException("graphics");

            if (image == null)
                throw new ArgumentNullException("image");

            #endregion

            var size = image.Size;
            var zoomX = destRect.Width / size.Width;
            var zoomY = destRect.Height / size.Height;
            // The smaller zoom wins. Example: destRect 200×100 and a 100×100 image give zoomX 2
            // and zoomY 1, so the image is drawn at 100×100, offset 50 from the left.
            var rect = zoomX < zoomY
                ? new RectangleF(destRect.Left, destRect.Top + (destRect.Height - size.Height * zoomX) / 2, destRect.Width, size.Height * zoomX)
                : new RectangleF(destRect.Left + (destRect.Width - size.Width * zoomY) / 2, destRect.Top, size.Width * zoomY, destRect.Height);

            graphics.DrawImage(image, rect);
        }

        public static void DrawRectangle(this Graphics graphics, Pen pen, RectangleF rect)
        {
            graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
        }

        /// <summary>
        /// Binary-searches a precomputed ascending list of sizes for one whose measured width of
        /// text is within precision of expectWidth; if none matches, the last size probed is
        /// returned. The search relies on width growing with font size.
        /// </summary>
        public static float GetNearestFontSize(this Graphics graphics, FontFamily fontFamily, float expectWidth, string text, float precision = 0.1f, float minSize = 1f, float maxSize = 1000f)
        {


            if (graphics == null)
                throw new ArgumentNullException("graphics");

            if (fontFamily == null)
                throw new ArgumentNullException("fontFamily");

            if (text == null)
                throw new ArgumentNullException("text");

            // A negative minSize is raised to 0, and a maxSize not above minSize becomes minSize +
            // 1.
            if (minSize < 0)
                minSize = 0;

            if (maxSize <= minSize)
                maxSize = minSize + 1;


            // Candidates are precision/30 apart. Example: the defaults 1 to 1000 with precision
            // 0.1 give a step of about 0.00333 and about 299,700 sizes, searched in about 19
            // probes.
            float step = precision / 30f;

            float[] sizes = Enumerable.Range(0, Convert.ToInt32(Math.Ceiling((maxSize - minSize) / step))).Select(i => i * step + minSize).ToArray();

            float actualFontSize;

            // Uses the generic typographic format and measures trailing spaces, so the width
            // covers the whole string without extra padding.
            using (var format = new StringFormat(StringFormat.GenericTypographic)
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            })
            {

                int lowerBound = sizes.GetLowerBound(0), upperBound = sizes.GetUpperBound(0), midPoint = lowerBound;
                while (lowerBound <= upperBound)
                {
                    // checked makes an overflow throw instead of wrapping.
                    midPoint = checked(lowerBound + upperBound) / 2;
                    using (var font = new Font(fontFamily, sizes[midPoint]))
                    {
                        SizeF size = graphics.MeasureString(text, font, PointF.Empty, format);

                        if (Math.Abs(size.Width - expectWidth) < precision)
                            break;
                        else if (size.Width > expectWidth)
                            upperBound = checked(midPoint - 1);
                        else if (size.Width < expectWidth)
                            lowerBound = checked(midPoint + 1);
                    }
                }
                actualFontSize = sizes[midPoint];
            }
            return actualFontSize;
        }
    }
}
