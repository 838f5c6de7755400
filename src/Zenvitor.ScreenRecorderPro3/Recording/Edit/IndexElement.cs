/*
 * Numbered badge annotation. Each new instance takes the next number from a counter shared by all
 * instances and draws it as white text over stacked circles: a radial shadow, a pale disc and a
 * translucent LineColor disc. IndexTextSize sets the font size, and the badge size and shadow
 * width are derived from it. OnAdded recenters the badge on its placement point, and the restore
 * hooks step the shared counter back or forward.
 */
using System.Windows;
using System.Windows.Media;
using System.Globalization;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
	internal class IndexElement : EditElement
	{
		#region Public Properties
		private uint indexValue;
		private int fontSize;
		private Brush drawingBrush;
		private Brush shadowBrush;
		private static readonly Brush backBrush = new SolidColorBrush(Color.FromArgb(0x4C, 0xFF, 0xFF, 0xFF));
		private static readonly GradientStop startGradientStop = new GradientStop() { Color = Color.FromArgb(0x00, 0x00, 0x00, 0x00), Offset = 0.0 };
		private static readonly GradientStop endGradientStop = new GradientStop() { Color = Color.FromArgb(0x00, 0x00, 0x00, 0x00), Offset = 1.0 };
		/// <summary>
		/// 每次创建都会增加1
		/// </summary>
		private static uint currentIndex = 1;

		/// <summary>
		/// 当前编号
		/// </summary>
		public static uint CurrentIndex
		{
			get { return currentIndex; }
			// The counter is clamped to at least 1, so a decrement from 1 leaves it at 1 rather
			// than 0.
			set { currentIndex = value < 1 ? 1 : value; }
		}

        public static void ResetIndex() {
            CurrentIndex = 1;
        }
		#endregion

		#region Private Members
		private double shadowRadius = 3; // 影子的相对半径
		#endregion

		public IndexElement()
		{
			this.AddField("LineColor", EditConfig.LineColor);
			this.AddField("IndexTextSize", EditConfig.IndexTextSize);

			// Every construction consumes a number, whether or not the element is later added.
			this.indexValue = CurrentIndex;
			CurrentIndex++;

			// UpdateFontSize must run here because it sets the Width and Height that OnAdded uses
			// to center the badge.
			UpdateFontSize();
			UpdateBackColor();

			this.DrawOnClick = true;
			this.CanMove = true;
		}

		public override void Draw()
		{
			using (DrawingContext dc = Visual.RenderOpen())
			{
				var bounds = DrawingBounds;
				var roundCenter = new Point(bounds.Left + bounds.Width / 2.0, bounds.Top + bounds.Height / 2.0);
				
				if (shadowBrush != null) {
					dc.DrawEllipse(shadowBrush, null, roundCenter, bounds.Width / 2.0, bounds.Height / 2.0);
				}
				// Each inner circle shrinks the radius: the pale disc by shadowRadius, and the
				// colored disc by a further 3.
				dc.DrawEllipse(backBrush, null, roundCenter, bounds.Width / 2.0 - shadowRadius, bounds.Height / 2.0 - shadowRadius);
                
				if (drawingBrush != null)
				{
					dc.DrawEllipse(drawingBrush, null, roundCenter, 
                                    bounds.Width / 2.0 - shadowRadius  - 3, bounds.Height / 2.0 - shadowRadius  - 3);
				}

				var text = new FormattedText(indexValue.ToString(), CultureInfo.CurrentCulture, 
					FlowDirection.LeftToRight, new Typeface(MediaFonts.FontFamilyDefault, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal),
					fontSize, Brushes.White);
				text.MaxTextWidth = this.Width;
				text.MaxTextHeight = this.Height;
				text.Trimming = TextTrimming.None;

				dc.DrawText(text, new Point(roundCenter.X - text.Width / 2.0, roundCenter.Y - text.Height / 2.0));
			}
		}

		protected override void OnFieldValueChanged(string fieldName)
		{
			base.OnFieldValueChanged(fieldName);

			if (fieldName == "LineColor")
			{
				UpdateBackColor();
			}
			else if (fieldName == "IndexTextSize")
			{
				UpdateFontSize();
			}
		}

		public override void OnAdded() {
			base.OnAdded();
			// Shifts the top-left corner so the badge's center lands where Left and Top were.
			this.Left -= Width / 2.0;
			this.Top -= Height / 2.0;

			this.Draw();
		}

		public override void OnAddRestore() {
			CurrentIndex--;
		}

		public override void OnDeleteRestore() {
			CurrentIndex++;
		}

		private void UpdateFontSize()
		{
			fontSize = 16;
			GetFieldValueAs("IndexTextSize", ref fontSize);

			// Example: size 16 gives shadowRadius 3.84 and Width = Height = 38.4 + 7.68 = 46.08.
			shadowRadius = fontSize * 0.24;
			Width = Height = fontSize * 2.4 + shadowRadius * 2;
			UpdateShadow();
		}

		private void UpdateBackColor()
		{
			var backColor = Colors.Red;
			GetFieldValueAs("LineColor", ref backColor);

			// The color's own alpha is replaced by 0x4C.
			drawingBrush = new SolidColorBrush(Color.FromArgb(0x4C, backColor.R, backColor.G, backColor.B));
		}

		private void UpdateShadow() {
			// x is the shadow width as a fraction of the radius, 3.84 / 23.04 ≈ 0.17 for size 16.
			// The gradient is transparent at the center, 0x33 black at x and transparent again at
			// the rim.
			var x = shadowRadius / (Width / 2.0);
			shadowBrush = new RadialGradientBrush(new GradientStopCollection() { 
				startGradientStop,
				new GradientStop(){
					Color = Color.FromArgb(0x33, 0x00, 0x00, 0x00), // 透明度：0.2
					Offset = x,
				},
				endGradientStop });
		}
	}
}
