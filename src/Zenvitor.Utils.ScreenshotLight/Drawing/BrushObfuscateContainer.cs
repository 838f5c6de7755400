/*
 * A blur brush stroke that paints nothing itself. The recorded stroke is widened to the brush
 * thickness and given as a region to a BrushBlurFilter, which is applied only over that region
 * within the clip rectangle. The filter is kept first in the list and takes its radius from the
 * blur radius field, updated on field changes. Strokes begin on mouse down and end on mouse up or
 * on leaving the canvas. The element cannot be moved, copied, rotated, clicked or drawn outside
 * the canvas.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing.Filters;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	[Serializable]
	internal class BrushObfuscateContainer : PathContainer {
		/// <summary>
		/// Shared by all instances; Width is reset before each widening.
		/// </summary>
		[NonSerialized]
		private static Pen widenPen = new Pen(Color.White);

		/// <summary>
		/// True except during an active stroke.
		/// </summary>
		[NonSerialized]
		bool drawingFinished = true;

		/// <summary>
		/// The defaults are blur radius 6 and thickness 12.
		/// </summary>
		public BrushObfuscateContainer(Surface parent) : base(parent) {
			AddField(GetType(), FieldType.BLUR_RADIUS, 6, true);
			AddField(GetType(), FieldType.LINE_THICKNESS, 12, false);
			InitializeThis();
		}

		/// <summary>
		/// Restores the flags, the field handler and the filter after deserialization.
		/// </summary>
		[OnDeserialized]
		void OnDeserialized(StreamingContext context)
		{
			InitializeThis();
		}

		void InitializeThis()
		{
			CanMove = false;
			CanDrawOutsideCanvas = false;
			CanCopy = false;
			CanRotate = false;
			drawingFinished = true;

			FieldChanged += BrushObfuscateContainer_FieldChanged;
			ConfigurePreparedFilters();
			widenPen.DashCap = DashCap.Round;
		}

		void BrushObfuscateContainer_FieldChanged(object sender, FieldChangedEventArgs e) {
			// Only changes to this element's blur radius update or rebuild the filter.
			if (sender.Equals(this) && e.Field.FieldType == FieldType.BLUR_RADIUS) {
				ConfigurePreparedFilters();
			}
		}

		public override void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle)
		{
			// Only invalidate intersecting area in the parent bitmap for performance improvement.
			if (clipRectangle.Width == 0 || clipRectangle.Height == 0 || Filters.Count <= 0) {
				return;
			}
			BrushBlurFilter filter = Filters[0] as BrushBlurFilter;
			if (filter != null)
			{
				// A copy of the stroke is widened, so freehandPath is left untouched; 12 at
				// ShowScale 100 stays 12, and zero or less falls back to 12.
				using (GraphicsPath path = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
				{
					int lineThickness = GetFieldValueAsInt(FieldType.LINE_THICKNESS);
					if (lineThickness <= 0)
					{
						lineThickness = 12;
					}
					widenPen.Width = lineThickness * ShowScale / 100f;
					WidenPath(path, widenPen);
					filter.ApplyRegion = new Region(path);
					Rectangle brushRect = Rectangle.Round(filter.ApplyRegion.GetBounds(graphics));
					// The blurred area is the region's bounds intersected with the clip.
					brushRect.Intersect(clipRectangle);
					filter.Apply(graphics, bmp, brushRect, renderMode);
				}
			}
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm) {
			// Don't draw as we have a filter
			return;
		}

		/// <summary>
		/// This is needed so that this element can't be clicked or dragged
		/// </summary>
		/// <param name="x"></param>
		/// <param name="y"></param>
		/// <returns></returns>
		public override bool ClickableAt(int x, int y) {
			return false;
		}

		public override bool HandleMouseDown(int mouseX, int mouseY) {
			// Marks the stroke as active before the base records the start.
			drawingFinished = false;
			return base.HandleMouseDown(mouseX, mouseY);
		}

		public override bool HandleMouseMove(int mouseX, int mouseY)
		{
			if (drawingFinished) {
				return true;
			}

			// Handle case where mouse exists, but keeps moving
			if (!parent.CanvasRectangle.Contains(mouseX, mouseY)) {
				// Leaving the canvas ends the stroke until the next mouse down.
				drawingFinished = true;
				return true;
			}
			return base.HandleMouseMove(mouseX, mouseY);
		}

		public override void HandleMouseUp(int mouseX, int mouseY) {
			drawingFinished = true;
		}

		/// <summary>
		/// Make sure the filter has the corrects properties
		/// </summary>
		private void ConfigurePreparedFilters()
		{
			// A BrushBlurFilter in first place gets the current radius in place. Otherwise every
			// filter is removed and a new one with that radius is added.
			int blurSize = GetFieldValueAsInt(FieldType.BLUR_RADIUS);
			if (Filters.Count > 0) {
                BrushBlurFilter filter = Filters[0] as BrushBlurFilter;
				// If the filter is BlurFilter and it is the "prepared" filter we can update. 
				if (filter != null) {
					filter.BlurRadius = blurSize;
					return;
				}
				while (Filters.Count > 0) {
					RemoveFilter(Filters[0]);
				}
			}
			BrushBlurFilter preparedFilter = new BrushBlurFilter(this);
			preparedFilter.BlurRadius = blurSize;
			AddFilter(preparedFilter);
		}
	}
}
