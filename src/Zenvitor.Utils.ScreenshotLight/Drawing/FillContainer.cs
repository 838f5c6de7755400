using System;
using System.Drawing;
using Zenvitor.Utils.Imaging;
using Point = System.Drawing.Point;

namespace  Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class FillContainer : DrawableContainer
	{
		public FillContainer(Surface parent) : base(parent)
		{
			Initialize();
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
		}

		private void Initialize()
		{
			this.CanCopy = false;
			this.CanMove = false;
			this.DrawOnClick = true;
			this.AutoSize = true;
			this.EnableGrippers = false;
			this.AutoFlatten = true;
			this.CanRotate = false;
		}

		public override bool HandleMouseDown(int x, int y)
		{
			// Clicks outside the canvas change nothing but are still reported as handled.
			if (parent.CanvasRectangle.Contains(x, y))
			{
				// Convert mouse from surface point to canvas point
				Point imagePoint = parent.ImageRectangle.Location;
				// Image at (20,30) and a click at (25,40) give pixel (5,10).
				var clickedPoint = new Point(x - imagePoint.X, y - imagePoint.Y);
				// Retrieve color
				Color color = GetFieldValueAsColor(FieldType.LINE_COLOR);
				// Make access to bitmap data 
				using (Bitmap orgiBitmap  = ImageOperator.Clone(parent.Image) as Bitmap)
				{
					Bitmap newBitmap = ImageOperator.FillColor(orgiBitmap, clickedPoint, color);
					// If a new bitmap was created
					if (newBitmap != null)
					{
						// Update the bitmap
						parent.SetImage(newBitmap, false);
					}
				}
			}
			return true;
		}
		
		public override void HandleMouseUp(int x, int y)
		{
			// Immediately remove this container, after it was used.
			parent.RemoveElement(this, false);
			parent.Invalidate();
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
		{
			// We don't actually draw, this is a tool which modified the image
		}
	}
}
