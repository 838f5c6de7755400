/*
 * Draws a filled arrow from the element's Left/Top corner to the opposite corner, with a tapered
 * shaft and a triangular head. The outline is cached in arrowPath and rebuilt by GetArrowPath
 * whenever bounds, location, line thickness or cloned data change, and after deserialization
 * because the path itself is not serialized. Draw and ClickableAt both use that cached path,
 * drawing nothing and reporting no hit while it is null.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using Zenvitor.Utils.ScreenRecorder.Imaging;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	[Serializable]
	public class ArrowContainer : DrawableContainer
	{
		[NonSerialized]
		private GraphicsPath arrowPath;

		public ArrowContainer()
		{
			Initialize();
		}

		public ArrowContainer(Surface parent) : base(parent)
		{
			// New arrows get red and thickness 2 as defaults for this type before Initialize hooks
			// field changes.
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
			AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
			Initialize();
		}

		[OnDeserialized]
		private void OnDeserialized(StreamingContext context)
		{
			// arrowPath is not serialized, so it is rebuilt here; the event subscription is also
			// lost and is restored by Initialize.
			arrowPath = GetArrowPath();
			Initialize();
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
		{
			if (arrowPath == null)
			{
				return;
			}
			// The state is saved and restored so the smoothing settings do not carry over to later
			// drawing on the same Graphics.
			GraphicsState state = graphics.Save();
			graphics.SmoothingMode = SmoothingMode.AntiAlias;
			graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;
			// The shape is filled as a region and its outline is then stroked in the same color.
			using (Region region = new Region(arrowPath))
			{
				Color color = GetFieldValueAsColor(FieldType.LINE_COLOR);
				using (Brush brush = new SolidBrush(color))
				{
					graphics.FillRegion(brush, region);
				}
				using (Pen pen = new Pen(color))
				{
					graphics.DrawPath(pen, arrowPath);
				}
			}
			graphics.Restore(state);
		}

		public override void ApplyBounds(RectangleF newBounds)
		{
			base.ApplyBounds(newBounds);
			arrowPath = GetArrowPath();
			// Bounds changes also repaint the parent surface; location changes only rebuild the
			// path.
			parent.Invalidate();
		}

		public override void OnLocateChanged()
		{
			base.OnLocateChanged();
			arrowPath = GetArrowPath();
		}

		public override bool ClickableAt(int x, int y)
		{
			if (arrowPath == null)
			{
				return false;
			}
			using (Region region = new Region(arrowPath))
			{
				if (region.IsVisible(x, y))
				{
					return true;
				}
			}
			return false;
		}

		protected void Initialize()
		{
			FieldChanged += ArrowContainer_FieldChanged;
			if (grippers != null)
			{
				// Grippers at indexes 0 and 4 are left as they are; indexes 1-3 and 5-7 are
				// disabled.
				int[] cantUseGripperIndexes = new int[]{ 1,2,3,5,6,7};
				foreach (int index in cantUseGripperIndexes)
				{
					grippers[index].Enabled = false;
				}
			}
		}

		private void ArrowContainer_FieldChanged(object sender, FieldChangedEventArgs e)
		{
			// Only thickness needs a rebuild because it sets the head size; color is read fresh on
			// every Draw.
			if (sender.Equals(this) && e.Field.FieldType == FieldType.LINE_THICKNESS)
			{
				arrowPath = GetArrowPath();
			}
		}

		/// <summary>
		/// 获取箭头的幅面Path
		/// </summary>
		private GraphicsPath GetArrowPath()
		{
			// The tip is the corner at Left+Width, Top+Height, so a negative Width or Height makes
			// the arrow point up or left.
			RectangleF rect = new RectangleF(Left, Top, Width, Height);
			float len = (float)Math.Sqrt((rect.Right - rect.Left) * (rect.Right - rect.Left) + (rect.Bottom - rect.Top) * (rect.Bottom - rect.Top));
			if (len == 0)
			{
				return null;
			}
			float width = GetFieldValueAsFloat(FieldType.LINE_THICKNESS);
			if (width < 0)
			{
				return null;
			}
			// Head length is three times the thickness but at least 10, and never longer than the
			// arrow, so a very short arrow is all head.
			float fOffset = (width * 3 > 10) ? (width * 3) : 10;
			if (len < fOffset)
			{
				fOffset = len;
			}
			// Points run tail, shaft side, barb, tip, barb, shaft side, back to tail; barbs sit
			// fOffset back from the tip and fOffset/2 to each side, and the shaft sides lie a
			// quarter and three quarters of the way between the barbs. Example: tail (0,0), tip
			// (30,40), thickness 2 gives len 50, fOffset 10, barbs (20,35) and (28,29), shaft
			// sides (22,33.5) and (26,30.5).
			GraphicsPath graphicsPath = new GraphicsPath();
			PointF[] pts = new PointF[6];
			pts[0] = rect.Location;
			pts[3] = new PointF(rect.Right, rect.Bottom);
			pts[2] = new PointF(pts[3].X - (((2 * pts[3].X - 2 * pts[0].X - pts[0].Y + pts[3].Y) * fOffset) / len / 2.0f),
				pts[3].Y - (((2 * pts[3].Y - 2 * pts[0].Y + pts[0].X - pts[3].X) * fOffset) / len / 2.0f));
			pts[4] = new PointF(pts[3].X - (((2 * pts[3].X - 2 * pts[0].X + pts[0].Y - pts[3].Y) * fOffset) / len / 2.0f),
				pts[3].Y - (((2 * pts[3].Y - 2 * pts[0].Y - pts[0].X + pts[3].X) * fOffset) / len / 2.0f));
			pts[1] = new PointF(pts[2].X + (pts[4].X - pts[2].X) / 4, pts[4].Y + (pts[2].Y - pts[4].Y) * 3 / 4);
			pts[5] = new PointF(pts[2].X + (pts[4].X - pts[2].X) * 3 / 4, pts[4].Y + (pts[2].Y - pts[4].Y) / 4);
			graphicsPath.AddLines(pts);
			graphicsPath.AddLine(pts[5], pts[0]);
			return graphicsPath;
		}

		public override void CloneData(object srcObj)
		{
			base.CloneData(srcObj as DrawableContainer);
			arrowPath = GetArrowPath();
		}
	}
}
