/*
 * A CheckBox that draws itself in one of two ways. With Appearance.Button it stays a flat button,
 * and the handlers wired up in the constructor swap BackgroundImage, Image and ForeColor from sets
 * of state images and colours, each falling back toward the normal image or colour. Solid
 * background images are built from the *BackColor properties when the size changes or the handle
 * is created. Otherwise the Paint handler draws its own box, tick or dot and text, tinted by
 * ControlState, which the mouse handlers move between Normal, Hover and Pressed. A Disabled flag,
 * kept in step with Enabled, blocks mouse handling and selects the disabled visuals.
 */
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle
{
	class WImageCheckBox : CheckBox
	{
		/// <summary>
		/// Bit masks for the three right-hand and three left-hand alignments; CalculateRect tests
		/// CheckAlign against them with a bitwise AND to decide which side the box goes on.
		/// </summary>
		private const ContentAlignment RightAlignment = ContentAlignment.TopRight | ContentAlignment.MiddleRight | ContentAlignment.BottomRight;
		private const ContentAlignment LeftAlignment = ContentAlignment.TopLeft | ContentAlignment.MiddleLeft | ContentAlignment.BottomLeft;

		/// <summary>
		/// Only drives the custom painting used when Appearance is not Button; the button mode
		/// ignores it.
		/// </summary>
		private ControlState _controlState;
		private bool _disabled;
		/// <summary>
		/// Default colour of the tick and of the indeterminate dot; hover and pressed shades are
		/// derived from it in the Paint handler through GetColor.
		/// </summary>
		private Color _checkedColor = Color.FromArgb(51, 161, 224);
		private Color _checkBoxBackColor = Color.White;
		private Color _checkBoxColor = Color.White;

		#region 属性
		/// <summary>
		/// The ForeColor set: every handler that changes ForeColor is skipped while NormalForeColor
		/// is empty, so leaving it unset keeps ForeColor under the caller's control.
		/// </summary>
		public Color NormalForeColor { get; set; }
		public Color DownForeColor { get; set; }
		public Color HoverForeColor { get; set; }
		public Color DisableForeColor { get; set; }
		public Color CheckedForeColor { get; set; }
		public Color DisableCheckedForeColor { get; set; }

		/// <summary>
		/// Only read by the size handler, which turns each non-empty colour here into a solid
		/// bitmap in the matching Background*Image property.
		/// </summary>
		public Color NormalBackColor { get; set; }
		public Color DownBackColor { get; set; }
		public Color HoverBackColor { get; set; }
		public Color DisableBackColor { get; set; }
		public Color HoverCheckedBackColor { get; set; }
		public Color DisableCheckedBackColor { get; set; }

		/// <summary>
		/// Foreground images for Appearance.Button; an unset state image falls back to NormalImage
		/// (checked ones first to NormalImageChecked).
		/// </summary>
		public Image NormalImage { get; set; }
		public Image DownImage { get; set; }
		public Image HoverImage { get; set; }
		public Image DisableImage { get; set; }

		public Image NormalImageChecked { get; set; }
		public Image DownImageChecked { get; set; }
		public Image HoverImageChecked { get; set; }
		public Image DisableImageChecked { get; set; }

		public Image BackgroundNormalImage { get; set; }
		public Image BackgroundDownImage { get; set; }
		public Image BackgroundHoverImage { get; set; }
		public Image BackgroundDisableImage { get; set; }

		public Image BackgroundHoverCheckedImage { get; set; }
		public Image BackgroundDisableCheckedImage { get; set; }

		public AnchorStyles BorderSides { get; set; }
		public Color BorderColor { get; set; }

		/// <summary>
		/// Private colours copied into FlatAppearance in button mode; the constructor sets all
		/// three to Transparent, so the flat button adds no hover or pressed tint over the
		/// background images.
		/// </summary>
		Color CheckedBackColor { get; set; }
		Color MouseDownBackColor { get; set; }
		Color MouseOverBackColor { get; set; }

		public ControlState ControlState
		{
			get
			{
				return this._controlState;
			}
			// Private so only the mouse handlers and the Disabled setter move the state; repaint
			// is requested only when the value really changes.
			private set
			{
				if (this._controlState != value) {
					this._controlState = value;
					this.Invalidate();
				}
			}
		}
		public Color CheckBoxColor
		{
			get
			{
				return this._checkBoxColor;
			}
			set
			{
				this._checkBoxColor = value;
				this.Invalidate();
			}
		}

		public Color CheckBoxBackColor
		{
			get
			{
				return this._checkBoxBackColor;
			}
			set
			{
				this._checkBoxBackColor = value;
				this.Invalidate();
			}
		}

		public Color CheckedColor
		{
			get
			{
				return this._checkedColor;
			}
			set
			{
				this._checkedColor = value;
				this.Invalidate();
			}
		}

		/// <summary>
		/// Separate from Enabled: EnabledChanged copies !Enabled into it, but it can also be set
		/// alone, leaving the control enabled while it ignores mouse input and shows disabled
		/// visuals.
		/// </summary>
		public bool Disabled
		{
			get
			{
				return this._disabled;
			}
			set
			{
				this._disabled = value;

				// The visual refresh needs a live window; before the handle exists the
				// HandleCreated handler re-runs this setter (Disabled = Disabled) to apply it
				// later.
				if (this.IsHandleCreated && !this.Disposing && !this.IsDisposed) {
					if (value) {
						Point position = Control.MousePosition;
						OnMouseUp(new MouseEventArgs(Control.MouseButtons, 1, position.X, position.Y, 0));
						OnMouseLeave(new MouseEventArgs(Control.MouseButtons, 1, position.X, position.Y, 0));
					}
					// Same fallback chains as the MouseLeave handler, so enabling or disabling
					// shows the resting look for the current Checked value, e.g. disabled and
					// checked uses BackgroundDisableCheckedImage, else BackgroundDisableImage,
					// else BackgroundNormalImage.
					if (Appearance == Appearance.Button) {
						this.BackgroundImage = Disabled ? (Checked ? BackgroundDisableCheckedImage ?? BackgroundDisableImage ?? BackgroundNormalImage : BackgroundDisableImage ?? BackgroundNormalImage) : (Checked ? BackgroundDownImage ?? BackgroundNormalImage : BackgroundNormalImage);
						this.Image = Disabled ? (Checked ? DisableImageChecked ?? NormalImageChecked ?? NormalImage : DisableImage ?? NormalImage) : (Checked ? NormalImageChecked ?? NormalImage : NormalImage);
					} else {
						// In painted mode a hover or pressed state left over from before the
						// change is dropped.
						this.ControlState = ControlState.Normal;
					}
					if (!NormalForeColor.IsEmpty) {
						this.ForeColor = Disabled ? (Checked ? (DisableCheckedForeColor.IsEmpty ? (DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : DisableCheckedForeColor) : DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : (Checked ? CheckedForeColor.IsEmpty ? NormalForeColor : CheckedForeColor : NormalForeColor);
					}

					Invalidate();
				}

				// Raised whether or not the handle exists, so listeners also hear changes made
				// before the control is shown.
				EventHandler disabledChanged = this.DisabledChanged;
				if (disabledChanged != null) {
					disabledChanged(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Side length of the square check box: the base size 13 passed through GetScaledValue with
		/// the X factor from DpiEx.ScaleXY, used for both width and height in CalculateRect and the
		/// Paint handler.
		/// </summary>
		protected int DefaultCheckButtonWidth
		{
			get
			{
				return 13.GetScaledValue(DpiEx.ScaleXY.X);
			}
		}
		/// <summary>
		/// Both flags start true in the constructor; clearing one makes ProcessCmdKey swallow that
		/// key.
		/// </summary>
		public bool AcceptReturn { get; set; }

		public bool AcceptSpace { get; set; }

		/// <summary>
		/// Returning false keeps the framework from drawing a focus rectangle.
		/// </summary>
		protected override bool ShowFocusCues
		{
			get
			{
				return false;
			}
		}
		/// <summary>
		/// Hand cursor by default; ResetCursor below returns to this rather than the base arrow.
		/// </summary>
		protected override Cursor DefaultCursor
		{
			get
			{
				return Cursors.Hand;
			}
		}

		/// <summary>
		/// The attribute records MiddleLeft as the designer default, matching what the constructor
		/// assigns, so the designer does not serialize that value.
		/// </summary>
		[DefaultValue(ContentAlignment.MiddleLeft)]
		public override ContentAlignment TextAlign
		{
			get
			{
				return base.TextAlign;
			}
			set
			{
				base.TextAlign = value;
			}
		}

		public event EventHandler DisabledChanged;
		#endregion

		#region 方法
		public override void ResetCursor()
		{
			this.Cursor = DefaultCursor;
		}

		/// <summary>
		/// Adds 4 pixels of width to what the base class measures.
		/// </summary>
		public override Size GetPreferredSize(Size proposedSize)
		{
			Size preferredSize = base.GetPreferredSize(proposedSize);
			preferredSize.Width += 4;
			return preferredSize;
		}
		protected override void WndProc(ref Message m)
		{
			base.WndProc(ref m);

			// Answering WM_NCHITTEST with -1 (HTTRANSPARENT) while Disabled makes the
			// control transparent to hit testing, so mouse input goes to whatever window lies
			// underneath. This is checked after base.WndProc so that it overrides the base result.
			if (this.Disabled && m.Msg == (int)WindowsMessages.NCHITTEST) {
				m.Result = (IntPtr)(-1);
			}
		}
		/// <summary>
		/// Returning true reports the key as handled, so Return or Space stops here instead of
		/// reaching the base handling that would toggle the box.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if ((!this.AcceptReturn && keyData == Keys.Return) || (!this.AcceptSpace && keyData == Keys.Space)) {
				return true;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}
		/// <summary>
		/// The mouse overrides below all drop the event while Disabled, so neither the base
		/// behaviour nor the handlers attached in the constructor run.
		/// </summary>
		protected override void OnClick(EventArgs e)
		{
			if (!this.Disabled) {
				base.OnClick(e);
			}
		}
		protected override void OnMouseEnter(EventArgs e)
		{
			if (!this.Disabled) {
				base.OnMouseEnter(e);
			}
		}
		protected override void OnMouseLeave(EventArgs e)
		{
			if (!this.Disabled) {
				base.OnMouseLeave(e);
			}
		}
		protected override void OnMouseUp(MouseEventArgs mevent)
		{
			if (!this.Disabled) {
				base.OnMouseUp(mevent);
			}
		}
		protected override void OnMouseDown(MouseEventArgs mevent)
		{
			if (!this.Disabled) {
				base.OnMouseDown(mevent);
			}
		}
		protected override void OnMouseMove(MouseEventArgs mevent)
		{
			if (!this.Disabled) {
				base.OnMouseMove(mevent);
			}
		}

		/// <summary>
		/// Hides the base PerformClick; the click goes through OnClick, so it does nothing while
		/// Disabled even when CanSelect is true.
		/// </summary>
		new public void PerformClick()
		{
			if (this.CanSelect) {
				this.ResetFlagsandPaint();
				OnClick(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Places the check box and the text area inside the client area for CheckAlign, mirroring
		/// left and right when RightToLeft is Yes. Example, MiddleLeft in a 24 px high control with
		/// a 13 px box: the box lands at X 1, Y (24 - 13) / 2 = 5, and the text starts at 1 + 13 +
		/// 2 = 16 with width Width - 16.
		/// </summary>
		private void CalculateRect(out Rectangle checkButtonRect, out Rectangle textRect)
		{
			checkButtonRect = new Rectangle(0, 0, this.DefaultCheckButtonWidth, this.DefaultCheckButtonWidth);
			textRect = Rectangle.Empty;
			bool leftAligned = (LeftAlignment & this.CheckAlign) != 0;
			bool rightAligned = (RightAlignment & this.CheckAlign) != 0;
			bool isRightToLeft = this.RightToLeft == RightToLeft.Yes;

			// Box on the left: a left alignment in normal layout, or a right alignment mirrored by
			// right-to-left; the switch therefore lists both Left and Right values.
			if ((leftAligned && !isRightToLeft) || (rightAligned && isRightToLeft)) {
				switch (this.CheckAlign) {
				case ContentAlignment.TopLeft:
				case ContentAlignment.TopRight:
					checkButtonRect.Y = 2;
					break;
				case ContentAlignment.MiddleLeft:
				case ContentAlignment.MiddleRight:
					checkButtonRect.Y = (this.Height - this.DefaultCheckButtonWidth) / 2;
					break;
				case ContentAlignment.BottomLeft:
				case ContentAlignment.BottomRight:
					checkButtonRect.Y = this.Height - this.DefaultCheckButtonWidth - 2;
					break;
				default:
					break;
				}
				checkButtonRect.X = 1;
				textRect = new Rectangle(checkButtonRect.Right + 2, 0, this.Width - checkButtonRect.Right - 2, this.Height);
			} else if ((rightAligned && !isRightToLeft) || (leftAligned && isRightToLeft)) {
				switch (this.CheckAlign) {
				case ContentAlignment.TopLeft:
				case ContentAlignment.TopRight:
					checkButtonRect.Y = 2;
					break;
				case ContentAlignment.MiddleLeft:
				case ContentAlignment.MiddleRight:
					checkButtonRect.Y = (this.Height - this.DefaultCheckButtonWidth) / 2;
					break;
				case ContentAlignment.BottomLeft:
				case ContentAlignment.BottomRight:
					checkButtonRect.Y = this.Height - this.DefaultCheckButtonWidth - 2;
					break;
				default:
					break;
				}
				checkButtonRect.X = this.Width - this.DefaultCheckButtonWidth - 1;
				textRect = new Rectangle(2, 0, this.Width - this.DefaultCheckButtonWidth - 6, this.Height);
			} else {
				switch (this.CheckAlign) {
				case ContentAlignment.TopCenter:
					checkButtonRect.Y = 2;
					textRect.Y = checkButtonRect.Bottom + 2;
					textRect.Height = this.Height - this.DefaultCheckButtonWidth - 6;
					break;
				case ContentAlignment.MiddleCenter:
					checkButtonRect.Y = (this.Height - this.DefaultCheckButtonWidth) / 2;
					textRect.Y = 0;
					textRect.Height = this.Height;
					break;
				case ContentAlignment.BottomCenter:
					checkButtonRect.Y = this.Height - this.DefaultCheckButtonWidth - 2;
					textRect.Y = 0;
					textRect.Height = this.Height - this.DefaultCheckButtonWidth - 6;
					break;
				default:
					break;
				}
				checkButtonRect.X = (this.Width - this.DefaultCheckButtonWidth) / 2;
				textRect.X = 2;
				textRect.Width = this.Width - 4;
			}
		}
		/// <summary>
		/// Draws a tick as two joined strokes through three points scaled to the box. For a 13x13
		/// box at the origin they are about (2.9, 5.2), (5.2, 8.7) and (9.75, 2.9), drawn with a 2
		/// px pen.
		/// </summary>
		private void DrawCheckedFlag(Graphics graphics, Rectangle rect, Color color)
		{
			PointF[] points = new[]
			{
				new PointF(rect.X + rect.Width / 4.5F, rect.Y + rect.Height / 2.5F),
				new PointF(rect.X + rect.Width / 2.5F, rect.Bottom - rect.Height / 3F),
				new PointF(rect.Right - rect.Width / 4F, rect.Y + rect.Height / 4.5F),
			};
			using (var pen = new Pen(color, 2F)) {
				graphics.DrawLines(pen, points);
			}   // using pen
		}
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// WImageCheckBox
			this.ResumeLayout(false);
		}

		/// <summary>
		/// Adds the offsets to each channel of colorBase and clamps to 0..255. Example:
		/// CheckedColor (51, 161, 224) with (35, 24, 9) gives (86, 185, 233) for hover, and with
		/// (-35, -24, -9) gives (16, 137, 215) for pressed.
		/// </summary>
		private Color GetColor(Color colorBase, int a, int r, int g, int b)
		{
			a = Math.Min(Math.Max(a + colorBase.A, 0), 255);
			r = Math.Min(Math.Max(r + colorBase.R, 0), 255);
			g = Math.Min(Math.Max(g + colorBase.G, 0), 255);
			b = Math.Min(Math.Max(b + colorBase.B, 0), 255);
			return Color.FromArgb(a, r, g, b);
		}

		/// <summary>
		/// Builds a new StringFormat each call, so the caller owns and disposes it (the Paint
		/// handler does so with using). Text is kept on one line and not clipped to the rectangle.
		/// </summary>
		private static StringFormat GetStringFormat(ContentAlignment alignment, bool rightToleft)
		{
			StringFormat format = new StringFormat(StringFormat.GenericTypographic) { FormatFlags = StringFormatFlags.NoWrap | StringFormatFlags.NoClip };
			if (rightToleft) {
				format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
			}

			// Maps the row of the alignment to LineAlignment and the column to Alignment, Near for
			// top or left and Far for bottom or right.
			switch (alignment) {
			case ContentAlignment.BottomCenter:
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Far;
				break;
			case ContentAlignment.BottomLeft:
				format.Alignment = StringAlignment.Near;
				format.LineAlignment = StringAlignment.Far;
				break;
			case ContentAlignment.BottomRight:
				format.Alignment = StringAlignment.Far;
				format.LineAlignment = StringAlignment.Far;
				break;
			case ContentAlignment.MiddleCenter:
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Center;
				break;
			case ContentAlignment.MiddleLeft:
				format.Alignment = StringAlignment.Near;
				format.LineAlignment = StringAlignment.Center;
				break;
			case ContentAlignment.MiddleRight:
				format.Alignment = StringAlignment.Far;
				format.LineAlignment = StringAlignment.Center;
				break;
			case ContentAlignment.TopCenter:
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Near;
				break;
			case ContentAlignment.TopLeft:
				format.Alignment = StringAlignment.Near;
				format.LineAlignment = StringAlignment.Near;
				break;
			case ContentAlignment.TopRight:
				format.Alignment = StringAlignment.Far;
				format.LineAlignment = StringAlignment.Near;
				break;
			default:
				break;
			}
			return format;
		}
		#endregion

		public WImageCheckBox()
		{
			this.AcceptReturn = (this.AcceptSpace = true);
			this.CheckedBackColor = Color.Transparent;
			this.MouseDownBackColor = Color.Transparent;
			this.MouseOverBackColor = Color.Transparent;
			this.CheckBoxColor = SystemColors.ControlDarkDark;
			this.CheckBoxBackColor = SystemColors.ControlLightLight;
			this.AutoSize = false;
			this.Font = Fonts.Font12;
			// ResizeRedraw repaints the whole control on every resize, which the centred and
			// right-aligned box positions depend on.
			this.DoubleBuffered = (this.ResizeRedraw = true);
			// Needed before BackColor can be set to Transparent a few lines below.
			this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);
			this.SetStyle(ControlStyles.Opaque, false);
			this.Margin = (this.Padding = Padding.Empty);
			this.BackColor = Color.Transparent;
			this.ForeColor = SystemColors.ControlText;
			this.BackgroundImageLayout = ImageLayout.Center;
			this.TextAlign = ContentAlignment.MiddleLeft;
			this.TextImageRelation = TextImageRelation.ImageBeforeText;

			// Rebuilds the solid background images from the *BackColor properties at the current
			// size; each image is a clone of a bitmap disposed by its using block. The order of
			// the assignments decides BackgroundImage: normal, then down if checked, then the
			// disabled variants, so the last matching one wins.
			EventHandler sizeChanged = delegate (object sender, EventArgs args) {
				var checkBox = sender as WImageCheckBox;
				// The exact type test means a subclass of this control skips the rebuild.
				if (checkBox != null && sender.GetType() == typeof(WImageCheckBox)) {
					Rectangle rect = (checkBox).ClientRectangle;
					rect = Rectangle.FromLTRB(rect.Left + this.Padding.Left, rect.Top + this.Padding.Top, rect.Right - this.Padding.Right, rect.Bottom - this.Padding.Bottom);

					// 创建不同状态下的图片，如果设置了可以用于Appearance.Button状态下的改变(最后刷新位置有点问题)
					if (rect.Width > 0 && rect.Height > 0) {
						if (!NormalBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(NormalBackColor), rect);
								} // using graphics
								checkBox.BackgroundNormalImage = bitmap.Clone() as Image;
								checkBox.BackgroundImage = checkBox.BackgroundNormalImage;
							} // using bitmap
						}
						if (!HoverBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(HoverBackColor), rect);
								} // using graphics
								checkBox.BackgroundHoverImage = bitmap.Clone() as Image;
							} // using bitmap
						}
						if (!DownBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(DownBackColor), rect);
								} // using graphics
								checkBox.BackgroundDownImage = bitmap.Clone() as Image;

								if (checkBox.Checked) {
									checkBox.BackgroundImage = checkBox.BackgroundDownImage;
								}
							} // using bitmap
						}
						if (!DisableBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(DisableBackColor), rect);
								} // using graphics
								checkBox.BackgroundDisableImage = bitmap.Clone() as Image;

								if (checkBox.Disabled && !this.Checked) {
									checkBox.BackgroundImage = checkBox.BackgroundDisableImage;
								}
							} // using bitmap
						}
						if (!HoverCheckedBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(HoverCheckedBackColor), rect);
								} // using graphics
								checkBox.BackgroundHoverCheckedImage = bitmap.Clone() as Image;
							} // using bitmap
						}
						if (!DisableCheckedBackColor.IsEmpty) {
							using (Bitmap bitmap = new Bitmap(rect.Width, rect.Height)) {
								using (Graphics graphics = Graphics.FromImage(bitmap)) {
									graphics.SmoothingMode = SmoothingMode.AntiAlias;
									graphics.PixelOffsetMode = PixelOffsetMode.Half;
									graphics.FillRectangle(new SolidBrush(DisableCheckedBackColor), rect);
								} // using graphics
								checkBox.BackgroundDisableCheckedImage = bitmap.Clone() as Image;

								if (checkBox.Disabled && this.Checked) {
									checkBox.BackgroundImage = checkBox.BackgroundDisableCheckedImage;
								}
							} // using bitmap
						}
						checkBox.Invalidate();
					}
				}
			};
			// Switching appearance only changes FlatStyle once the handle exists; before that, the
			// HandleCreated handler sets FlatStyle itself.
			this.AppearanceChanged += delegate (object sender, EventArgs args) {
				if (this.Appearance == Appearance.Button && this.IsHandleCreated) {
					this.FlatStyle = FlatStyle.Flat;
					this.FlatAppearance.BorderSize = 0;
					this.FlatAppearance.CheckedBackColor = CheckedBackColor;
					this.FlatAppearance.MouseDownBackColor = MouseDownBackColor;
					this.FlatAppearance.MouseOverBackColor = MouseOverBackColor;
				} else {
					this.FlatStyle = FlatStyle.Standard;
				}
			};
			// Brings button mode up to date when the window is first created: builds the
			// background images, selects images and colours for the current Checked and Disabled
			// values, and turns off the flat border.
			this.HandleCreated += delegate (object sender, EventArgs args) {
				if (this.Appearance == Appearance.Button) {
					sizeChanged(sender, args);

					this.BackgroundImage = Disabled ? (Checked ? BackgroundDisableCheckedImage ?? BackgroundDisableImage ?? BackgroundNormalImage : BackgroundDisableImage ?? BackgroundNormalImage) : (Checked ? BackgroundDownImage ?? BackgroundNormalImage : BackgroundNormalImage);
					this.Image = Disabled ? (Checked ? DisableImageChecked ?? NormalImageChecked ?? NormalImage : DisableImage ?? NormalImage) : (Checked ? NormalImageChecked ?? NormalImage : NormalImage);
					this.FlatStyle = FlatStyle.Flat;
					this.FlatAppearance.BorderSize = 0;
					this.FlatAppearance.CheckedBackColor = CheckedBackColor;
					// While checked, the hover and pressed flat colours are set to
					// CheckedBackColor so a checked button keeps one tint under the mouse; the
					// other mouse handlers repeat this rule.
					this.FlatAppearance.MouseDownBackColor = Checked ? CheckedBackColor : MouseDownBackColor;
					this.FlatAppearance.MouseOverBackColor = Checked ? CheckedBackColor : MouseOverBackColor;
				} else {
					this.FlatStyle = FlatStyle.Standard;
				}
				if (!NormalForeColor.IsEmpty) {
					this.ForeColor = Checked ? (CheckedForeColor.IsEmpty ? NormalForeColor : CheckedForeColor) : NormalForeColor;
				}
				// Re-runs the Disabled setter now that IsHandleCreated is true, applying the
				// disabled visuals and raising DisabledChanged.
				Disabled = Disabled;
			};
			this.MouseEnter += delegate (object sender, EventArgs args) {
				if (this.Appearance == Appearance.Button) {
					// Checked hover falls back from BackgroundHoverCheckedImage to
					// BackgroundDownImage to BackgroundNormalImage, so a checked button without a
					// hover image keeps its down look.
					this.BackgroundImage = Checked ? BackgroundHoverCheckedImage ?? BackgroundDownImage ?? BackgroundNormalImage : BackgroundHoverImage ?? BackgroundNormalImage;
					this.Image = Checked ? HoverImageChecked ?? NormalImageChecked ?? NormalImage : HoverImage ?? NormalImage;

					this.FlatAppearance.MouseDownBackColor = Checked ? CheckedBackColor : MouseDownBackColor;
					this.FlatAppearance.MouseOverBackColor = Checked ? CheckedBackColor : MouseOverBackColor;
				} else {
					ControlState = ControlState.Hover;
				}

				if (!NormalForeColor.IsEmpty) {
					// Priority while checked is CheckedForeColor, then HoverForeColor, then
					// NormalForeColor; unchecked skips the checked colour.
					this.ForeColor = Checked ? CheckedForeColor.IsEmpty ? HoverForeColor.IsEmpty ? NormalForeColor : HoverForeColor : CheckedForeColor : HoverForeColor.IsEmpty ? NormalForeColor : HoverForeColor;
				}
			};
			// A second handler on the same event, run for both appearances: it asks the parent to
			// reset its own cursor.
			this.MouseEnter += delegate (object sender, EventArgs args) {
				if (sender is Control) {
					if (((Control)sender).Parent != null) {
						((Control)sender).Parent.ResetCursor();
					}
				}
			};
			// Restores the resting look for the current Checked and Disabled values, the same
			// choice the Disabled setter makes.
			this.MouseLeave += delegate (object sender, EventArgs args) {
				if (Appearance == Appearance.Button) {
					this.BackgroundImage = Disabled ? (Checked ? BackgroundDisableCheckedImage ?? BackgroundDisableImage ?? BackgroundNormalImage : BackgroundDisableImage ?? BackgroundNormalImage) : (Checked ? BackgroundDownImage ?? BackgroundNormalImage : BackgroundNormalImage);
					this.Image = Disabled ? (Checked ? DisableImageChecked ?? NormalImageChecked ?? NormalImage : DisableImage ?? NormalImage) : (Checked ? NormalImageChecked ?? NormalImage : NormalImage);
					this.FlatAppearance.MouseDownBackColor = Checked ? CheckedBackColor : MouseDownBackColor;
					this.FlatAppearance.MouseOverBackColor = Checked ? CheckedBackColor : MouseOverBackColor;
				} else {
					ControlState = ControlState.Normal;
				}

				if (!NormalForeColor.IsEmpty) {
					this.ForeColor = Disabled ? (Checked ? (DisableCheckedForeColor.IsEmpty ? (DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : DisableCheckedForeColor) : DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : (Checked ? CheckedForeColor.IsEmpty ? NormalForeColor : CheckedForeColor : NormalForeColor);
				}
			};
			this.MouseDown += delegate (object sender, MouseEventArgs args) {
				if (this.Appearance == Appearance.Button) {
					// The pressed background is the down image whether or not the box is checked,
					// while the foreground image does depend on Checked.
					this.BackgroundImage = BackgroundDownImage ?? BackgroundNormalImage;
					this.Image = Checked ? DownImageChecked ?? NormalImageChecked ?? NormalImage : DownImage ?? NormalImage;
					this.FlatAppearance.MouseDownBackColor = Checked ? CheckedBackColor : MouseDownBackColor;
					this.FlatAppearance.MouseOverBackColor = Checked ? CheckedBackColor : MouseOverBackColor;
				} else if (args.Button == MouseButtons.Left && args.Clicks == 1) {
					ControlState = ControlState.Pressed;
				}

				if (!NormalForeColor.IsEmpty) {
					this.ForeColor = Checked ? CheckedForeColor.IsEmpty ? DownForeColor.IsEmpty ? NormalForeColor : DownForeColor : CheckedForeColor : DownForeColor.IsEmpty ? NormalForeColor : DownForeColor;
				}
			};
			this.MouseUp += delegate (object sender, MouseEventArgs args) {
				// Skipped while the owning form is disposing or disposed; a control with no form
				// still updates.
				Form form = this.FindForm();
				if (form == null || (!form.IsDisposed && !form.Disposing)) {
					Point point = this.PointToClient(Control.MousePosition);
					if (this.Appearance == Appearance.Button) {
						if (Disabled) {
							this.BackgroundImage = BackgroundDisableImage ?? BackgroundNormalImage;
							this.Image = Checked ? DisableImageChecked ?? NormalImageChecked ?? NormalImage : DisableImage ?? NormalImage;
						} else if (this.RectangleToScreen(this.ClientRectangle).Contains(Control.MousePosition)) {
							this.BackgroundImage = Checked ? BackgroundHoverCheckedImage ?? BackgroundDownImage ?? BackgroundNormalImage : BackgroundHoverImage ?? BackgroundNormalImage;
							this.Image = Checked ? HoverImageChecked ?? NormalImageChecked ?? NormalImage : HoverImage ?? NormalImage;
						} else {
							this.BackgroundImage = Checked ? BackgroundDownImage ?? BackgroundNormalImage : BackgroundNormalImage;
							this.Image = Checked ? NormalImageChecked ?? NormalImage : NormalImage;
						}
						this.FlatAppearance.MouseDownBackColor = Checked ? CheckedBackColor : MouseDownBackColor;
						this.FlatAppearance.MouseOverBackColor = Checked ? CheckedBackColor : MouseOverBackColor;
					} else if (args.Button == MouseButtons.Left && args.Clicks == 1) {
						ControlState = Disabled ? ControlState.Normal : this.RectangleToScreen(this.ClientRectangle).Contains(Control.MousePosition) ? ControlState.Hover : ControlState.Normal;
					}

					if (!NormalForeColor.IsEmpty) {
						// When enabled, a set CheckedForeColor wins for a checked box; otherwise
						// hover colour applies only if the pointer is inside the client area.
						this.ForeColor = Disabled ? (Checked ? (DisableCheckedForeColor.IsEmpty ? (DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : DisableCheckedForeColor) : DisableForeColor.IsEmpty ? NormalForeColor : DisableForeColor) : (Checked && !CheckedForeColor.IsEmpty ? CheckedForeColor : this.ClientRectangle.Contains(point) ? HoverForeColor.IsEmpty ? NormalForeColor : HoverForeColor : NormalForeColor);
					}
					this.Invalidate();
				}
			};
			// Replays a mouse up with the current pointer position and buttons so the images and
			// colours follow the new Checked value. It goes through the OnMouseUp override, so
			// nothing refreshes while Disabled, and in painted mode ControlState changes only if
			// the left button is down at that moment.
			this.CheckedChanged += delegate (object sender, EventArgs args) {
				Point p = Control.MousePosition;
				this.OnMouseUp(new MouseEventArgs(Control.MouseButtons, 1, p.X, p.Y, 0));
			};
			this.EnabledChanged += delegate (object sender, EventArgs args) {
				this.Disabled = !this.Enabled;
			};
			this.SizeChanged += sizeChanged;
			// Runs after the base class has painted. In button mode it only adds border lines; in
			// the other mode it repaints everything itself.
			this.Paint += delegate (object sender, PaintEventArgs args) {
				Rectangle clientRectangle = ClientRectangle;
				Graphics graphics = args.Graphics;
				graphics.SmoothingMode = SmoothingMode.AntiAlias;
				graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
				graphics.PixelOffsetMode = PixelOffsetMode.Half;
				//当状态为Appearance.Button时(FlatStyle.Flat)
				if (this.Appearance == Appearance.Button) {
					// Each side in BorderSides gets a 1 px line, drawn at Right - 1 and Bottom - 1
					// so it stays inside the client area; nothing is drawn while BorderColor is
					// empty.
					if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left) {
						if (!BorderColor.IsEmpty) {
							graphics.DrawLine(new Pen(BorderColor), new Point(0, 0), new Point(0, clientRectangle.Bottom - 1));
						}
					}
					if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right) {
						if (!BorderColor.IsEmpty) {
							graphics.DrawLine(new Pen(BorderColor), new Point(clientRectangle.Right - 1, 0), new Point(clientRectangle.Right - 1, clientRectangle.Bottom - 1));
						}
					}
					if ((BorderSides & AnchorStyles.Top) == AnchorStyles.Top) {
						if (!BorderColor.IsEmpty) {
							graphics.DrawLine(new Pen(BorderColor), new Point(0, 0), new Point(clientRectangle.Right - 1, 0));
						}
					}
					if ((BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom) {
						if (!BorderColor.IsEmpty) {
							graphics.DrawLine(new Pen(BorderColor), new Point(0, clientRectangle.Bottom - 1), new Point(clientRectangle.Right - 1, clientRectangle.Bottom - 1));
						}
					}
				} else {
					// 默认的外观(FlatStyle.Standard)
					OnPaintBackground(args);
					Rectangle checkButtonRect;
					Rectangle textRect;
					this.CalculateRect(out checkButtonRect, out textRect);
					// Shifts the box right by a scaled 1 px and the text by a scaled 2 px beyond
					// what CalculateRect returns.
					checkButtonRect.Offset(1.GetScaledValue(DpiEx.ScaleXY.X), 0);
					textRect.Offset(2.GetScaledValue(DpiEx.ScaleXY.X), 0);
					Color boxBorderColor;
					Color highlightColor;
					Color checkColor;
					bool drawHighlight = false;
					// Tests Enabled, not Disabled, so a control that is Disabled but still Enabled
					// gets normal colours here.
					if (this.Enabled) {
						switch (this.ControlState) {
						case ControlState.Hover:
							boxBorderColor = CheckBoxColor;
							highlightColor = CheckBoxColor;
							checkColor = GetColor(CheckedColor, 0, 35, 24, 9);
							drawHighlight = true;
							break;
						case ControlState.Pressed:
							boxBorderColor = CheckBoxColor;
							highlightColor = GetColor(CheckBoxColor, 0, -13, -8, -3);
							checkColor = GetColor(CheckedColor, 0, -35, -24, -9);
							drawHighlight = true;
							break;
						default:
							boxBorderColor = CheckBoxColor;
							highlightColor = Color.Empty;
							checkColor = CheckedColor;
							break;
						}
					} else {
						// Disabled look is the same colours at alpha 100; drawHighlight stays
						// false, so highlightColor is not used in this branch.
						boxBorderColor = Color.FromArgb(100, CheckBoxColor);
						highlightColor = Color.FromArgb(100, CheckBoxColor);
						checkColor = Color.FromArgb(100, CheckedColor);
					}

					// Drawing order: box fill, optional 2 px highlight frame, tick or dot, then
					// the 1 px border last so it sits on top of the highlight.
					using (SolidBrush brush = new SolidBrush(CheckBoxBackColor)) {
						graphics.FillRectangle(brush, checkButtonRect);
					}
					if (drawHighlight) {
						using (Pen pen = new Pen(highlightColor, 2F.GetScaledValue(DpiEx.ScaleXY.X))) {
							graphics.DrawRectangle(pen, checkButtonRect);
						}
					}
					switch (this.CheckState) {
					case CheckState.Checked: {
						this.DrawCheckedFlag(graphics, checkButtonRect, checkColor);
						break;
					}
					case CheckState.Indeterminate: {
						Rectangle rectangle = checkButtonRect;
						// The dot is the box shrunk by a scaled 2 px on every side, filled with a
						// radial gradient from full checkColor at the centre to half alpha (127)
						// at the edge; equal Positions and Factors make the blend linear.
						rectangle.Inflate(DpiEx.GetScaledSize(-2, -2));
						using (GraphicsPath graphicsPath = new GraphicsPath()) {
							graphicsPath.AddEllipse(rectangle);
							using (PathGradientBrush pathGradientBrush = new PathGradientBrush(graphicsPath)) {
								pathGradientBrush.CenterColor = checkColor;
								pathGradientBrush.SurroundColors = new Color[]
								{
									Color.FromArgb(127, checkColor)
								};
								pathGradientBrush.Blend = new Blend
								{
									Positions = new float[]
									{
										0F,
										0.4F,
										1F
									},
									Factors = new float[]
									{
										0F,
										0.4F,
										1F
									}
								};
								graphics.FillEllipse(pathGradientBrush, rectangle);
							}
						}
						break;
					}
					default:
						break;
					}
					using (Pen pen = new Pen(boxBorderColor, (float)1.GetScaledValue(DpiEx.ScaleXY.X))) {
						graphics.DrawRectangle(pen, checkButtonRect);
					}
					// Text uses ForeColor when enabled and the system GrayText colour otherwise,
					// inside textRect with the format built from TextAlign and RightToLeft.
					using (SolidBrush brush = new SolidBrush(this.Enabled ? this.ForeColor : SystemColors.GrayText)) {
						using (StringFormat format = GetStringFormat(this.TextAlign, this.RightToLeft == RightToLeft.Yes)) {
							graphics.DrawString(this.Text, this.Font, brush, textRect, format);
						}
					}
				}
			};
		}
	}
}
