/*
 * Erases a freehand stroke by painting the canvas background over a region made by widening the
 * stroke path with a pen as thick as the LINE_THICKNESS field. The pen is built in InitializeThis
 * and rebuilt whenever that field changes, so Draw widens with the current thickness. On mouse-up
 * the parent surface is asked to flatten this element, and ClickableAt returns false, so a
 * finished stroke cannot be picked or moved.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    internal class ProEraserContainer : PathContainer
    {
        [NonSerialized]
        private Pen widenPen = null;

        public ProEraserContainer(Surface parent) : base(parent)
        {
            // The field must exist before InitializeThis reads it to build widenPen.
            AddField(GetType(), FieldType.LINE_THICKNESS, 8, false);
            InitializeThis();
        }
		
        private void InitializeThis() {
            CanMove = false;
            CanDrawOutsideCanvas = false;
            CanCopy = false;
            AutoFlatten = true;
            CanRotate = false;
            widenPen = new Pen(Color.White, GetFieldValueAsFloat(FieldType.LINE_THICKNESS));
            FieldChanged += new FieldChangedEventHandler(EraserDcOnFieldChanged);
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {
            // WidenPath gets a fresh path built from the stroke's points and types, so this method
            // leaves freehandPath itself untouched.
            using (var path = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
            {
                WidenPath(path, widenPen);

                using (Region region = new Region(path))
                {
                    // In export mode, an opaque target gets the background color forced to alpha
                    // 255 so no translucent pixels are written. An alpha target gets the parent's
                    // background brush, or white if none is set.
                    if (rm == RenderMode.EXPORT)
                    {
                        if (!Image.IsAlphaPixelFormat(parent.Image.PixelFormat))
                        {
                            using (Brush brush = new SolidBrush(Color.FromArgb(255, parent.CanvasBackgroundColor)))
                            {
                                graphics.FillRegion(brush, region);
                            }
                        }
                        else
                        {
                            // This brush belongs to the parent or is a stock brush, so it is not
                            // disposed here.
                            Brush brush = (this.parent.CanvasBackgroundBrush != null) ? this.parent.CanvasBackgroundBrush : Brushes.White;
                            graphics.FillRegion(brush, region);
                        }
                    }
                    else
                    {
                        // On screen the region is cleared through a clip; the state is saved and
                        // restored so the clip does not carry over to later drawing.
                        GraphicsState state = graphics.Save();

                        graphics.SetClip(region, CombineMode.Replace);
                        // An opaque bitmap gets the background with alpha forced to 255; otherwise
                        // the background color is cleared in as it is, translucency included.
                        if ((bmp != null) && !Image.IsAlphaPixelFormat(bmp.PixelFormat))
                        {
                            graphics.Clear(Color.FromArgb(255, parent.CanvasBackgroundColor));
                        }
                        else
                        {
                            graphics.Clear(parent.CanvasBackgroundColor);
                        }
                        graphics.Restore(state);
                    }
                }
            }
        }

        public override bool ClickableAt(int x, int y)
        {
            return false;
        }

        public override void HandleMouseUp(int mouseX, int mouseY)
        {
            base.HandleMouseUp(mouseX, mouseY);
            // The stroke is handed to the parent for flattening as soon as the mouse is released.
            this.parent.FlattenElement(this);
        }

        void EraserDcOnFieldChanged(object sender, FieldChangedEventArgs e)
        {
            if (e.Field.FieldType == FieldType.LINE_THICKNESS)
            {
                if (widenPen != null)
                {
                    // The old pen is disposed before the new one replaces it, since this container
                    // is its only holder.
                    widenPen.Dispose();
                }
                widenPen = new Pen(Color.White, GetFieldValueAsFloat(FieldType.LINE_THICKNESS));
            }
        }
    }
}
