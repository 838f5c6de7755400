/*
 * Implements a magnifier that draws a circular, nearest-neighbour enlargement of SourceImage
 * around a point, plus a crosshair frame image and a text readout. VerifyZoomAnimation chooses
 * which diagonal quadrant around the cursor the magnifier should occupy and sends that
 * cursor-relative rectangle to a RectangleAnimator. Draw takes such a cursor-relative rectangle,
 * offsets it by the cursor, draws the lens, then adds the frame and text.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class Zoomer
    {
        // 此处直接写死, 如果需要自定义, 则需要提供修改方法除非需要
        public readonly int ZOOMER_SIZE = DpiProcessor.GetScaledValue(164, ScaleXY.X);

        /// <summary>
        /// The 41 px source square is drawn into the larger destination, roughly 4 times magnified
        /// at 164 px.
        /// </summary>
        public readonly int SOURCE_WIDTH = DpiProcessor.GetScaledValue(41, ScaleXY.X);
        public readonly int SOURCE_HEIGHT = DpiProcessor.GetScaledValue(41, ScaleXY.X);
        public readonly Size ZOOMER_IMG_SIZE = DpiProcessor.GetScaledSize(162, 162);
        /// <summary>
        /// Diameter of the visible circular lens.
        /// </summary>
        private readonly int DIAMETER = DpiProcessor.GetScaledValue(126, ScaleXY.X);

        // resource
        private System.Drawing.Brush backgroundBrush = new TextureBrush(ResMgr.Table.ZoomerBackground, WrapMode.Tile);
        private System.Drawing.Image crossImgUp = ResMgr.Table.ZoomerCrossUp;
        private System.Drawing.Image crossImgDown = ResMgr.Table.ZoomerCrossDown;
        private System.Drawing.Brush sizeTextBrush = new SolidBrush(Color.White);
        private System.Drawing.StringFormat sizeTextFormat = new StringFormat();
        private Size textSize = DpiProcessor.GetScaledSize(100, 32);
        private Point upTextOffset = DpiProcessor.GetScaledPoint(30, 128);
        private Point downTextOffset = DpiProcessor.GetScaledPoint(30, 0);

        public Image SourceImage { get; set; }
        public bool ShowSize { get; set; }

        public Size Size
        {
            get
            {
                return new Size(ZOOMER_SIZE, ZOOMER_SIZE);
            }
        }

        public Zoomer()
        {
            ShowSize = true;

            sizeTextFormat.Alignment = StringAlignment.Center;
            sizeTextFormat.LineAlignment = StringAlignment.Center;
        }

        public void VerifyZoomAnimation(RectangleAnimator zoomAnimator, Point pos, Rectangle captureRect, bool allowZoomOverCaptureRect)
        {
            if (zoomAnimator == null)
                return;

            // The bounds of the screen that contains the cursor.
            var workingRegion = Screen.GetBounds(pos);

            Rectangle magnifierRect = zoomAnimator.Final;
            magnifierRect.Offset(pos);

            Point offset = new Point(20, 20);

            // Four candidate spots, each offset 20 px diagonally from the cursor.
            Rectangle leftTop = new Rectangle(pos.X - (offset.X + Size.Width), pos.Y - (offset.Y + Size.Height), Size.Width, Size.Height);
            Rectangle rightTop = new Rectangle(pos.X + offset.X, pos.Y - (offset.Y + Size.Height), Size.Width, Size.Height);
            Rectangle leftBottom = new Rectangle(pos.X - (offset.X + Size.Width), pos.Y + offset.Y, Size.Width, Size.Height);
            Rectangle rightBottom = new Rectangle(pos.X + offset.X, pos.Y + offset.Y, Size.Width, Size.Height);

            Point newPos = Point.Empty;

            // The preference order is bottom-right, bottom-left, top-right, top-left. A spot must
            // lie wholly on the screen and, unless overlap is allowed, must not touch captureRect.
            if (workingRegion.Contains(rightBottom) && (allowZoomOverCaptureRect || !captureRect.IntersectsWith(rightBottom)))
                newPos = new Point(offset.X, offset.Y);
            else if (workingRegion.Contains(leftBottom) && (allowZoomOverCaptureRect || !captureRect.IntersectsWith(leftBottom)))
                newPos = new Point(-offset.X - Size.Width, offset.Y);
            else if (workingRegion.Contains(rightTop) && (allowZoomOverCaptureRect || !captureRect.IntersectsWith(rightTop)))
                newPos = new Point(offset.X, -offset.Y - Size.Width);
            else if (workingRegion.Contains(leftTop) && (allowZoomOverCaptureRect || !captureRect.IntersectsWith(leftTop)))
                newPos = new Point(-offset.X - Size.Width, -offset.Y - Size.Width);

            // If no spot avoids the capture rectangle, the search is repeated once with overlap
            // allowed. If that also fails, newPos stays at 0,0, placing the magnifier's corner at
            // the cursor.
            if (newPos == Point.Empty && !allowZoomOverCaptureRect)
            {
                VerifyZoomAnimation(zoomAnimator, pos, captureRect, true);
                return;
            }

            // The destination is relative to the cursor, matching what Draw expects.
            zoomAnimator.ChangeDestination(new Rectangle(newPos, Size));
        }

        public void Draw(Graphics graphics, Point sourcePosition, Rectangle dstRectangle, Size sizeToShow)
        {
            // Formats the readout, for example "320 x 240".
            Draw(graphics, sourcePosition, dstRectangle, sizeToShow.Width.ToString() + " x " + sizeToShow.Height.ToString(), "");
        }

        /// <summary>
        /// The same with the readout given as text; a non-empty second text follows the first.
        /// </summary>
        public void Draw(Graphics graphics, Point sourcePosition, Rectangle dstRectangle, string sizeText, string extraText)
        {
            // Nothing is drawn without an image or when the destination is narrower than the
            // magnifier.
            if (SourceImage == null || dstRectangle.Width < ZOOMER_SIZE)
                return;

            // Converts the cursor-relative destination to absolute coordinates.
            dstRectangle.Offset(sourcePosition);

            // A source square centred on the point. For example, 41 / 2 = 20, so it starts 20 px
            // left of X.
            Rectangle srcRectangle = new Rectangle(sourcePosition.X - ((SOURCE_WIDTH / 2)), sourcePosition.Y - ((SOURCE_HEIGHT / 2)), SOURCE_WIDTH, SOURCE_HEIGHT);

            DrawZoomedImage(graphics, dstRectangle, srcRectangle);
            // A destination below the cursor uses the "up" frame image.
            DrawDecroration(graphics, dstRectangle.Y > sourcePosition.Y, dstRectangle, string.IsNullOrEmpty(extraText) ? sizeText : sizeText + " " + extraText);
        }

        private void DrawZoomedImage(Graphics graphics, Rectangle dstRectangle, Rectangle srcRectangle)
        {
            // State is saved and restored so the clip and speed-oriented modes do not leak to
            // later drawing. Nearest-neighbour keeps the enlarged pixels sharp.
            var graphicState = graphics.Save();
            graphics.SmoothingMode = SmoothingMode.HighSpeed;
            graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
            graphics.CompositingQuality = CompositingQuality.HighSpeed;
            graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;

            using (GraphicsPath path = new GraphicsPath())
            {
                // The circle is centred in the destination. The tiled background fills it first,
                // so any uncovered area shows the pattern.
                Rectangle container = new Rectangle(dstRectangle.Left + dstRectangle.Width / 2 - DIAMETER / 2, dstRectangle.Top + dstRectangle.Height / 2 - DIAMETER / 2, DIAMETER, DIAMETER);
                path.AddEllipse(container);
                graphics.SetClip(path);

                graphics.FillRectangle(backgroundBrush, container);

                graphics.DrawImage(SourceImage, dstRectangle, srcRectangle, GraphicsUnit.Pixel);
            }

            graphics.Restore(graphicState);
        }

        private void DrawDecroration(Graphics graphics, bool useImageUp, Rectangle dstRectangle, string sizeToShow)
        {
            graphics.SmoothingMode = SmoothingMode.HighQuality;
            var yOffset = DpiProcessor.GetScaledValue(16, ScaleXY.Y);

            if (useImageUp)
            {
                if (crossImgUp != null)
                {
                    // The frame is centred horizontally and shifted down. The text box sits 128
                    // scaled px lower, below the lens.
                    var rect = new Rectangle(dstRectangle.X + (dstRectangle.Width - ZOOMER_IMG_SIZE.Width) / 2, dstRectangle.Y + yOffset + 1, ZOOMER_IMG_SIZE.Width, ZOOMER_IMG_SIZE.Height);
                    graphics.DrawImage(crossImgUp, rect);

                    var textRect = new RectangleF(rect.X + upTextOffset.X, rect.Y + upTextOffset.Y, textSize.Width, textSize.Height);
                    DrawRectSize(graphics, sizeToShow, textRect);
                }
            }
            else
            {
                if (crossImgDown != null)
                {
                    // The frame is shifted up, with the text box at its top edge.
                    var rect = new Rectangle(dstRectangle.X + (dstRectangle.Width - ZOOMER_IMG_SIZE.Width) / 2, dstRectangle.Y - yOffset + 3, ZOOMER_IMG_SIZE.Width, ZOOMER_IMG_SIZE.Height);
                    graphics.DrawImage(crossImgDown, rect);

                    var textRect = new RectangleF(rect.X + downTextOffset.X, rect.Y + downTextOffset.Y, textSize.Width, textSize.Height);
                    DrawRectSize(graphics, sizeToShow, textRect);
                }
            }
        }

        private void DrawRectSize(Graphics graphics, string sizeToShow, RectangleF textRect)
        {
            // With ShowSize off, the frame is still drawn, but no text appears.
            if (ShowSize)
            {
                graphics.DrawString(sizeToShow, Fonts.Font11, sizeTextBrush, textRect, sizeTextFormat);
            }
        }
    }
}
