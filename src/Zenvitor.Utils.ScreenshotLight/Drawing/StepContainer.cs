/*
 * Draws numbered or lettered step markers on a surface. Three static counters (numbers, lowercase
 * letters and uppercase letters) are shared by every marker. When a marker is created with a
 * parent surface, or its STEP_INDEX field changes, it copies the current counter of its kind into
 * its label and then advances that counter, so the next marker gets the next value. Draw fills an
 * ellipse or rectangle and centres that label in it. HandleMouseUp and OnResizingBounds share a
 * remembered default size.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// Numbered or lettered step marker.
	/// </summary>
	internal class StepContainer : DrawableContainer
	{
		/// <summary>
		/// STEP_INDEX values: 1 picks uppercase letters, 2 picks lowercase letters, and any other
		/// value picks numbers.
		/// </summary>
		private const int IndexUpper = 1;
		private const int IndexLower = 2;
		private const int StepEllipse = 0;

		/// <summary>
		/// Raised by the three counter setters, only when a counter's value actually changes.
		/// </summary>
		public static event EventHandler CurIndexChaned = (a, b) => { };

		/// <summary>
		/// Set when a letter counter wraps from Z or z back to A or a; the Latest* getters use it
		/// to report Z or z instead of A or a.
		/// </summary>
		private static bool upperLooped = false;
		private static bool lowerLooped = false;
		private static readonly int defaultSizeLen = 40;
		private static int curNumberIndex = 1;
		private static char curLowerCharIndex = 'a';
		private static char curUpperCharIndex = 'A';
		private static SizeF defaultSize;
		private static StringFormat strFormat;
		/// <summary>
		/// The label captured when the marker took its index; it is kept separately and does not
		/// follow later counter changes.
		/// </summary>
		private string indexStr = "";

		public static int CurNumberIndex
		{
			get
			{
				return curNumberIndex;
			}
			private set
			{
				if (curNumberIndex != value)
				{
					curNumberIndex = value;
					CurIndexChaned(null, EventArgs.Empty);
				}
			}
		}

		public static int LatestNumberIndex
		{
			get
			{
				// Returns the value the previous marker received, never less than 1: a counter at
				// 5 gives 4, and a counter at 1 gives 1.
				return CurNumberIndex <= 1 ? 1 : CurNumberIndex - 1;
			}
		}

		public static char CurLowerCharIndex
		{
			get
			{
				return curLowerCharIndex;
			}
			private set
			{
				if (curLowerCharIndex != value)
				{
					curLowerCharIndex = value;
					CurIndexChaned(null, EventArgs.Empty);
				}
			}
		}

		public static char LatestLowerCharIndex
		{
			get
			{
				// At 'a' the previous letter is 'z' only after a wrap; otherwise it is 'a'. From
				// 'c' this gives 'b'.
				return CurLowerCharIndex <= 'a' ? (lowerLooped ? 'z' : 'a') : (char)(CurLowerCharIndex - 1);
			}
		}

		public static char CurUpperCharIndex
		{
			get
			{
				return curUpperCharIndex;
			}
			private set
			{
				if (curUpperCharIndex != value)
				{
					curUpperCharIndex = value;
					CurIndexChaned(null, EventArgs.Empty);
				}
			}
		}

		public static char LatestUpperCharIndex
		{
			get
			{
				return CurUpperCharIndex <= 'A' ? (upperLooped ? 'Z' : 'A') : (char)(CurUpperCharIndex - 1);
			}
		}

		/// <summary>
		/// Holds the newest marker created with a surface until Draw runs for it the first time.
		/// </summary>
		public static StepContainer UndrawnInstance { get; set; }

		public static void SetCurNumberIndex(int i)
		{
			// Zero and negative values are ignored, so the number counter stays at 1 or above.
			if (i > 0)
			{
				CurNumberIndex = i;
			}
		}

		/// <summary>
		/// Letters outside the range for the chosen type are ignored, and a type that is neither
		/// upper nor lower changes nothing.
		/// </summary>
		public static void SetCurCharIndex(char c, int indexType)
		{
			if (indexType == IndexUpper)
			{
				if (c >= 'A' && c <= 'Z')
				{
					CurUpperCharIndex = c;
				}
			}
			else
			{
				if (indexType == IndexLower)
				{
					if (c >= 'a' && c <= 'z')
					{
						CurLowerCharIndex = c;
					}
				}
			}
		}

		public static void DecreaseIndex(StepContainer sc)
		{
			if (sc != null)
			{
				// Steps back the counter named by the marker's own STEP_INDEX type.
				DecreaseIndex(sc.GetFieldValueAsInt(FieldType.STEP_INDEX));
			}
		}

		public static void IncreaseIndex(int indexType)
		{
			switch (indexType)
			{
			case IndexUpper:
				// Letters wrap: 'Z' becomes 'A' and sets the looped flag. Numbers grow without an
				// upper bound.
				if (CurUpperCharIndex < 'Z')
				{
					CurUpperCharIndex++;
				}
				else
				{
					CurUpperCharIndex = 'A';
					upperLooped = true;
				}
				break;
			case IndexLower:
				if (CurLowerCharIndex < 'z')
				{
					CurLowerCharIndex++;
				}
				else
				{
					CurLowerCharIndex = 'a';
					lowerLooped = true;
				}
				break;
			default:
				CurNumberIndex++;
				break;
			}
		}

		/// <summary>
		/// Stops at 'A', 'a' or 1 and never wraps backwards.
		/// </summary>
		public static void DecreaseIndex(int indexType)
		{
			switch (indexType)
			{
			case IndexUpper:
				if (CurUpperCharIndex > 'A')
				{
					CurUpperCharIndex--;
				}
				break;
			case IndexLower:
				if (CurLowerCharIndex > 'a')
				{
					CurLowerCharIndex--;
				}
				break;
			default:
				if (CurNumberIndex > 1)
				{
					CurNumberIndex--;
				}
				break;
			}
		}

		public static void ResetIndex()
		{
			CurNumberIndex = 1;
			CurLowerCharIndex = 'a';
			CurUpperCharIndex = 'A';
			// Also restores the marker size that a resize may have changed.
			defaultSize = new SizeF(defaultSizeLen, defaultSizeLen);
		}

		public StepContainer(Surface parent)
			: base(parent)
		{
			this.DrawOnClick = true;
			AddField(GetType(), FieldType.LINE_COLOR, Color.White, false);
			AddField(GetType(), FieldType.FILL_COLOR, Color.Red, false);
			AddField(GetType(), FieldType.OPACITY, 100, true);
			// Default 0 selects numbering, and default shape 0 selects the ellipse.
			AddField(GetType(), FieldType.STEP_INDEX, 0, true);
			AddField(GetType(), FieldType.STEP_SHAPE, 0, true);
			Initialize();
			// The label must be read before IncreaseIndex, so this marker keeps the current value
			// and the counter moves on for the next one.
			UpdateMyIndex(false);
			IncreaseIndex(GetFieldValueAsInt(FieldType.STEP_INDEX));
			UndrawnInstance = this;
		}

		/// <summary>
		/// Only hooks field changes; it reads and advances no counter and leaves the label empty.
		/// </summary>
		public StepContainer()
			: base()
		{
			Initialize();
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
		{
			if (UndrawnInstance == this)
			{
				UndrawnInstance = null;
			}
			var state = graphics.BeginContainer();
			try
			{
				SetDrawingProperties(graphics);
				var disRect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
				// FILL_COLOR paints the shape and LINE_COLOR paints the text.
				Color lineColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
				int opacity = GetFieldValueAsInt(FieldType.OPACITY);
				if (opacity > 0)
				{
					// Opacity maps to alpha as 255 times the capped percentage divided by 100; 50
					// gives an alpha of 127.
					lineColor = Color.FromArgb((255 * Math.Min(opacity, 100)) / 100, lineColor.R, lineColor.G, lineColor.B);
					using (Brush lineBrush = new SolidBrush(lineColor))
					{
						int stepShape = GetFieldValueAsInt(FieldType.STEP_SHAPE);
						if (stepShape == StepEllipse)
						{
							graphics.FillEllipse(lineBrush, disRect);
						}
						else
						{
							graphics.FillRectangle(lineBrush, disRect);
						}
					}
				}

				Color fillColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
				using (Brush fillBrush = new SolidBrush(Color.FromArgb(
					(255 * Math.Min(opacity, 100)) / 100, fillColor.R, fillColor.G, fillColor.B)))
				{
					if (disRect.Height > 4)
					{
						// The font height is 48 percent of the marker height, so a 40-pixel marker
						// gets 19.2-pixel text.
						using (var font = new Font(SystemFonts.CaptionFont.FontFamily, disRect.Height * 0.48f,
							FontStyle.Regular, GraphicsUnit.Pixel))
						{
							graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
							graphics.DrawString(indexStr, font, fillBrush, disRect, strFormat);
						}
					}
				}
			}
			finally
			{
				graphics.EndContainer(state);
			}
		}

		public override void HandleMouseUp(int x, int y)
		{
			// ShowScale is a percentage, so at 200 the minimum is 80 pixels.
			int minSize = (int)(defaultSizeLen * ShowScale / 100f);
			if (Width < minSize || Height < minSize)
			{
				Width = (int)(defaultSize.Width * ShowScale / 100f);
				Height = (int)(defaultSize.Height * ShowScale / 100f);
				// Centres the default-sized marker on the point where the drag started. At scale
				// 100 a plain click gives 40 by 40 and moves the marker by -20,-20.
				MoveBy(-Width / 2, -Height / 2);
			}
		}

		/// <summary>
		/// index shape.
		/// </summary>
		/// <param name="useLastIndex">use real index or last index</param>
		public void UpdateMyIndex(bool useLastIndex = false)
		{
			switch (GetFieldValueAsInt(FieldType.STEP_INDEX))
			{
			case IndexUpper:
				indexStr = useLastIndex ? LatestUpperCharIndex.ToString() : CurUpperCharIndex.ToString();
				break;
			case IndexLower:
				indexStr = useLastIndex ? LatestLowerCharIndex.ToString() : CurLowerCharIndex.ToString();
				break;
			default:
				indexStr = useLastIndex ? LatestNumberIndex.ToString() : CurNumberIndex.ToString();
				break;
			}
		}

		protected override void OnResizingBounds(Gripper gr, RectangleF boundsBeforeResize, ref RectangleF boundsAfterResize)
		{
			base.OnResizingBounds(gr, boundsBeforeResize, ref boundsAfterResize);
			// Stores the new size at scale 100, so that HandleMouseUp reuses it at any zoom: 80
			// pixels wide at scale 200 is stored as 40.
			defaultSize = new SizeF(boundsAfterResize.Width * 100f / ShowScale, boundsAfterResize.Height * 100f / ShowScale);
		}

		private void Initialize()
		{
			this.FieldChanged += StepContainer_FieldChanged;
		}

		private void SetDrawingProperties(Graphics graphics)
		{
			graphics.SmoothingMode = SmoothingMode.AntiAlias;
			graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
			graphics.CompositingQuality = CompositingQuality.HighQuality;
			graphics.PixelOffsetMode = PixelOffsetMode.None;
		}

		private void StepContainer_FieldChanged(object sender, FieldChangedEventArgs e)
		{
			if (e.Field.FieldType == FieldType.STEP_INDEX)
			{
				UpdateMyIndex(false);
				// The counter of the newly chosen type advances; the counter of the previous type
				// is left as it was.
				IncreaseIndex(GetFieldValueAsInt(FieldType.STEP_INDEX));
			}
		}

		public override void CloneData(object srcObj)
		{
			base.CloneData(srcObj);
			var src = srcObj as StepContainer;
			if (src != null)
			{
				// The label is not a field, so it is copied here to keep the clone showing the
				// same index.
				indexStr = src.indexStr;
			}
		}

		static StepContainer()
		{
			// NoWrap and NoClip keep a long label on one line even when it overflows the shape.
			strFormat = new StringFormat(StringFormatFlags.NoWrap | StringFormatFlags.NoClip);
			strFormat.Alignment = StringAlignment.Center;
			strFormat.LineAlignment = StringAlignment.Center;
			defaultSize = new SizeF(defaultSizeLen, defaultSizeLen);
		}
	}
}
