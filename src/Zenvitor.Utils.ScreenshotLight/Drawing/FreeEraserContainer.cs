/*
 * Lets the user erase part of the picture with a freehand stroke, putting the surface's original
 * image back along the stroke instead of drawing a line. The stroke is widened by a pen whose
 * width follows the LINE_THICKNESS field, which defaults to 8. The widened stroke is then filled
 * with a texture of the parent's original image. The container cannot be moved, copied, rotated or
 * clicked, and it deselects itself on mouse-up.
 */
using System;
using Zenvitor.Utils.Imaging;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// This container takes care of the freehand drawings
	/// </summary>
	internal class FreeEraserContainer : PathContainer
	{
		[NonSerialized]
		private Pen widenPen;

		public FreeEraserContainer(Surface parent) : base(parent)
		{
			AddField(GetType(), FieldType.LINE_THICKNESS, 8, false);
			InitializeThis();
		}
		
		private void InitializeThis()
		{
			CanMove = false;
			CanDrawOutsideCanvas = false;
			CanCopy = false;
			CanRotate = false;
			widenPen = new Pen(Color.White, GetFieldValueAsFloat(FieldType.LINE_THICKNESS));
			FieldChanged += new FieldChangedEventHandler(EraserDcOnFieldChanged);
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
		{
			// Widens a copy, so freehandPath keeps its thin outline while the widened shape
			// becomes the region filled with the original image.
			using (GraphicsPath path = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
			{
				WidenPath(path, widenPen);
				using (Region region = new Region(path))
				{
					using (Brush brush = new TextureBrush(parent.OriginalImage))
					{
						graphics.FillRegion(brush, region);
					}
				}	
			}
		}

		/// <summary>
		/// Never reports a hit, so an eraser stroke can't be picked up by clicking it.
		/// </summary>
		public override bool ClickableAt(int x, int y)
		{
			return false;
		}

		public override void HandleMouseUp(int mouseX, int mouseY)
		{
			base.HandleMouseUp(mouseX, mouseY);
			Selected = false;
		}
		
		private void EraserDcOnFieldChanged(object sender, FieldChangedEventArgs e)
		{
			if (widenPen != null) widenPen.Dispose();
			// Only a thickness change rebuilds the pen, with round dash caps.
			if (e.Field.FieldType == FieldType.LINE_THICKNESS)
			{
				widenPen = new Pen(Color.White, GetFieldValueAsFloat(FieldType.LINE_THICKNESS));
				widenPen.DashCap = DashCap.Round;
			}
		}
	}
}
