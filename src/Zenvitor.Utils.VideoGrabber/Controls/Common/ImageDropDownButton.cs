/*
 * A button that is split into a main area and a narrow arrow strip on its right, and that opens
 * either a ToolStripDropDown menu or a separate Form beneath, above or beside itself. A mouse
 * press is hit-tested against the two areas and routed to ShowDropDown or, in split mode, to the
 * ButtonClick event. The checked state is never set by callers: it follows the open state of the
 * menu or form through their Opening, Closed and VisibleChanged events, and it in turn selects the
 * colors, images and arrow direction used when painting. The arrow-strip width is reused in
 * hit-testing, painting, layout padding and preferred size, so those four must stay consistent
 * when it changes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Controls.Utils;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
	[DefaultProperty("Text")]
	[DefaultEvent("Click")]
	public class ImageDropDownButton : ImageCheckBox
	{
		protected IContainer components = (IContainer) null;
		/// <summary>
		/// Set by the DisableDropDownButtonImageChecked setter; true only while a non-null custom
		/// image is assigned, otherwise the disabled checked arrow is derived from the normal
		/// checked image at alpha 128.
		/// </summary>
		private volatile bool _customDisableDropDownButtonImageCheck = false;
		/// <summary>
		/// Same rule as the field above, for the disabled unchecked arrow image.
		/// </summary>
		private volatile bool _customDisableDropDownButtonImage = false;
		private ToolStripDropDown _dropDownMenu;
		private Form _dropDownForm;
		private Image _disableDropDownButtonImage;
		private Image _disableDropDownButtonImageChecked;

		public ImageDropDownButton()
		  : base()
		{
			// Runs before the defaults below, so these assignments win over anything
			// InitializeComponent sets for the same properties.
			this.InitializeComponent();
			// In device-independent units; it is scaled by DpiEx before every use, so 16 at a
			// scale of 1 gives a 16-pixel arrow strip.
			this.DropDownButtonWidth = 16f;
			this.DropDownTriangleHeight = 6f;
			this.DropDownDirection = ToolStripDropDownDirection.Default;
			this.SeparatorLineColor = SystemColors.ControlDarkDark;
		}
		
		[DefaultValue(false)]
		public bool SplitMode { get; set; }

		public Color SeparatorLineColor { get; set; }

		[DefaultValue(16)]
		public float DropDownButtonWidth { get; set; }

		public Image NormalDropDownButtonImageChecked { get; set; }

		public Image DisableDropDownButtonImageChecked
		{
			get
			{
				return this._disableDropDownButtonImageChecked;
			}
			set
			{
				this._disableDropDownButtonImageChecked = value;
				this._customDisableDropDownButtonImageCheck = (this.DisableDropDownButtonImageChecked != null);
			}
		}

		public Image NormalDropDownButtonImage { get; set; }

		public Image HoverDropDownButtonImage { get; set; }

		public Image DownDropDownButtonImage { get; set; }

		public Image DisableDropDownButtonImage
		{
			get
			{
				return this._disableDropDownButtonImage;
			}
			set
			{
				this._disableDropDownButtonImage = value;
				this._customDisableDropDownButtonImage = (this.DisableDropDownButtonImage != null);
			}
		}

		[DefaultValue(6)]
		public float DropDownTriangleHeight { get; set; }

		[DefaultValue(ToolStripDropDownDirection.Default)]
		public ToolStripDropDownDirection DropDownDirection { get; set; }

		public Point DropDownPosition { get; set; }

		public Control DropDownSource { get; set; }

		[DefaultValue(false)]
		public bool ShowAsForm { get; set; }

		public ToolStripDropDown DropDownMenu
		{
			get
			{
				return this._dropDownMenu;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				// The equality check stops the same menu from being subscribed twice when it is
				// reassigned, which would make each handler run twice per event.
				if (!Equals(this._dropDownMenu, value))
				{
					// Handlers are detached from the old menu before replacing it, so a menu
					// shared elsewhere no longer toggles this button's checked state.
					if (this.DropDownMenu != null)
					{
						this.DropDownMenu.Opening -= this.DropDownMenuOnOpening;
						this.DropDownMenu.Closing -= this.DropDownMenuOnClosing;
						this.DropDownMenu.Closed -= this.DropDownMenuOnClosed;
					}
					this._dropDownMenu = value;
					if (this.DropDownMenu != null)
					{
						this.DropDownMenu.Opening += this.DropDownMenuOnOpening;
						this.DropDownMenu.Closing += this.DropDownMenuOnClosing;
						this.DropDownMenu.Closed += this.DropDownMenuOnClosed;
					}
				}
			}
		}

		public Form DropDownForm
		{
			get
			{
				return this._dropDownForm;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				// Mirrors the DropDownMenu setter: the old form loses its VisibleChanged handler
				// and the new one gains it, and reassigning the same form changes nothing.
				if (!Equals(this._dropDownForm, value))
				{
					if (this.DropDownForm != null)
					{
						this.DropDownForm.VisibleChanged -= this.DropDownFormOnVisibleChanged;
					}
					this._dropDownForm = value;
					if (this.DropDownForm != null)
					{
						this.DropDownForm.VisibleChanged += this.DropDownFormOnVisibleChanged;
					}
				}
			}
		}

		public ToolStripItem[] DropDownItems
		{
			get
			{
				// With no menu an empty array is returned rather than null, so callers can
				// enumerate without a null check.
				if (this.DropDownMenu == null)
				{
					return new ToolStripItem[0];
				}
				return this.DropDownMenu.Items.OfType<ToolStripItem>().ToArray();
			}
		}

		public ToolStripMenuItem[] DropDownMenuItems
		{
			get
			{
				if (this.DropDownMenu == null)
				{
					return new ToolStripMenuItem[0];
				}
				// OfType filters out separators and other non-menu items, so this can hold fewer
				// entries than DropDownItems.
				return this.DropDownMenu.Items.OfType<ToolStripMenuItem>().ToArray();
			}
		}

		[DefaultValue(false)]
		[Browsable(false)]
		[Bindable(false)]
		[SettingsBindable(false)]
		public override bool Checked
		{
			get
			{
				return base.Checked;
			}
			// Assignments are ignored on purpose; the checked state is driven only by the
			// drop-down handlers through base.Checked, so it always reflects whether the menu or
			// form is open.
			set
			{
			}
		}

		[DefaultValue(typeof(ContentAlignment), "MiddleLeft")]
		[Localizable(true)]
		[Category("Appearance")]
		public new ContentAlignment ImageAlign
		{
			get
			{
				return base.ImageAlign;
			}
			set
			{
				base.ImageAlign = value;
			}
		}
		
		public event MouseEventHandler ButtonClick;

		protected virtual void OnButtonClick(MouseEventArgs e)
		{
			this.ButtonClick.Raise(this, e);
		}

		protected virtual void DropDownMenuOnClosing(object sender, ToolStripDropDownClosingEventArgs e)
		{
			// Cancels the close when the click or focus change happens while the pointer is over
			// this button. The menu therefore stays open through that press, and OnMouseDown then
			// calls ShowDropDown, which sees Checked true and closes it explicitly. Without this
			// the menu would close on the press and immediately reopen.
			e.Cancel = ( (e.CloseReason == ToolStripDropDownCloseReason.AppFocusChange || e.CloseReason == ToolStripDropDownCloseReason.AppClicked 
				|| e.CloseReason == ToolStripDropDownCloseReason.ItemClicked) 
				&& this.RectangleToScreen(this.ClientRectangle).Contains(MousePosition));
		}

		protected virtual void DropDownMenuOnClosed(object sender, ToolStripDropDownClosedEventArgs e)
		{
			// Clearing the state and invalidating makes the button repaint with the unchecked
			// colors and a downward arrow.
			base.Checked = false;
			this.Invalidate();
		}

		protected virtual void DropDownMenuOnOpening(object sender, CancelEventArgs e)
		{
			base.Checked = true;
			this.Invalidate();
		}

		private void DropDownFormOnVisibleChanged(object sender, EventArgs eventArgs)
		{
			// The form's current visibility becomes the checked state, so hiding the form by any
			// means unchecks the button.
			Form dropDownControl = sender as Form;
			if (dropDownControl != null)
			{
				base.Checked = dropDownControl.Visible;
			}
			this.Invalidate();
		}
		
		private void InitializeComponent()
		{
			this.SuspendLayout();
			this.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0); // Border color for MouseOverBackColor, MouseDownBackColor, and CheckedBackColor states
			this.FlatAppearance.BorderSize = 0; // Size of border around flat style button
			this.FlatAppearance.CheckedBackColor = Color.Transparent; // Color of button's background when checked
			this.FlatAppearance.MouseDownBackColor = Color.Transparent; // Color of button's background when clicked
			this.FlatAppearance.MouseOverBackColor = Color.Transparent; // Color of button's background when hovered over
			this.ImageAlign = ContentAlignment.MiddleLeft;
			this.ResumeLayout(false);
		}

		/// <summary>
		/// Chooses the arrow image for the current state. Unchecked and enabled uses hover or
		/// normal, and while pressed prefers the down image over hover. Disabled uses the custom
		/// disabled image or the normal one at alpha 128. Checked prefers
		/// NormalDropDownButtonImageChecked, otherwise the down, hover or normal image turned by
		/// Rotate180FlipX, which equals a vertical flip, so a down arrow becomes an up arrow.
		/// </summary>
		protected virtual Image GetDropDownButtonImage()
		{
			Image image;
			if (!this.Checked)
			{
				if (!this.Disabled && this.Enabled)
				{
					if (!this.IsDown)
					{
						image = this.IsHover ? this.HoverDropDownButtonImage : this.NormalDropDownButtonImage;
					}
					else
					{
						image = (this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage);
					}
				}
				else
				{
					image = (this._customDisableDropDownButtonImage ? this.DisableDropDownButtonImage : this.NormalDropDownButtonImage.AlphaImage(128));
				}
			}
			else if (!this.Disabled && this.Enabled)
			{
				image = (this.NormalDropDownButtonImageChecked ?? (this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage ?? this.NormalDropDownButtonImage).RotateFlipImage(RotateFlipType.Rotate180FlipX));
			}
			else
			{
				image = (this._customDisableDropDownButtonImageCheck ? this.DisableDropDownButtonImageChecked : this.NormalDropDownButtonImageChecked.AlphaImage(128));
				// Covers a disabled checked state where neither a custom nor a normal checked
				// image yields a result; it falls back to the enabled checked choice.
				if (image == null)
				{
					image = (this.NormalDropDownButtonImageChecked ?? (this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage ?? this.NormalDropDownButtonImage).RotateFlipImage(RotateFlipType.Rotate180FlipX));
				}
			}
			// Final fallback for states whose chosen image is unset, for example hover with no
			// HoverDropDownButtonImage.
			if (image == null)
			{
				image = (this.NormalDropDownButtonImage ?? this.NormalDropDownButtonImageChecked);
			}
			// DrawBackground treats a null result here as no image and draws a filled triangle in
			// its place.
			return image.GetScaledImage(false);
		}

		protected override Color GetForeColor()
		{
			// Disabled takes DisableForeColor; checked or pressed takes DownForeColor, or
			// HoverForeColor when that is empty; hover takes HoverForeColor; otherwise
			// NormalForeColor. Treating checked like pressed keeps the button looking pressed
			// while its drop-down is open.
			Color foreColor = this.Disabled || !this.Enabled ? this.DisableForeColor : this.Checked || this.IsDown ? !this.DownForeColor.IsEmpty ? this.DownForeColor : this.HoverForeColor : this.IsHover ? this.HoverForeColor : this.NormalForeColor;

			// An empty color from any branch, such as an unset DisableForeColor, falls back to
			// NormalForeColor.
			if (foreColor.IsEmpty)
			{
				return this.NormalForeColor;
			}
			return foreColor;
		}

		protected override Color GetBackColor()
		{
			// Same state order and empty-color fallback as GetForeColor, applied to the
			// background.
			Color backColor = this.Disabled || !this.Enabled ? this.DisableBackColor : this.Checked || this.IsDown ? !this.DownBackColor.IsEmpty ? this.DownBackColor : this.HoverBackColor : this.IsHover ? this.HoverBackColor : this.NormalBackColor;

			if (backColor.IsEmpty)
			{
				return this.NormalBackColor;
			}
			return backColor;
		}

		protected override Color GetBorderColor()
		{
			// Same state order and empty-color fallback as GetForeColor, applied to the border.
			Color borderColor = this.Disabled || !this.Enabled ? this.DisableBorderColor : this.Checked || this.IsDown ? !this.DownBorderColor.IsEmpty ? this.DownBorderColor : this.HoverBorderColor : this.IsHover ? this.HoverBorderColor : this.NormalBorderColor;

			if (borderColor.IsEmpty)
			{
				return this.NormalBorderColor;
			}
			return borderColor;
		}

		/// <summary>
		/// Checked is grouped with pressed, so an open drop-down shows DownImage, or HoverImage
		/// when that is null. Any null choice falls back to NormalImage, and a null scaled image
		/// falls back to the base implementation.
		/// </summary>
		protected override Image GetImage()
		{
			Image image;
			if (!this.Disabled && this.Enabled)
			{
				if (!this.Checked && !this.IsDown)
				{
					image = this.IsHover ? this.HoverImage : this.NormalImage;
				}
				else
				{
					image = (this.DownImage ?? this.HoverImage);
				}
			}
			else
			{
				image = this.DisableImage;
			}
			if (image == null)
			{
				image = this.NormalImage;
			}
			return image.GetScaledImage(false) ?? base.GetImage();
		}

		/// <summary>
		/// Follows the same state rules and fallbacks as GetImage, for the background image.
		/// </summary>
		protected override Image GetBackgroundImage()
		{
			Image backgroundImage;
			if (!this.Disabled && this.Enabled)
			{
				if (!this.Checked && !this.IsDown)
				{
					backgroundImage = this.IsHover ? this.HoverBackgroundImage : this.NormalBackgroundImage;
				}
				else
				{
					backgroundImage = this.DownBackgroundImage ?? this.HoverBackgroundImage;
				}
			}
			else
			{
				backgroundImage = this.DisableBackgroundImage;
			}
			if (backgroundImage == null)
			{
				backgroundImage = this.NormalBackgroundImage;
			}
			return backgroundImage.GetScaledImage(false) ?? base.GetBackgroundImage();
		}

		protected override string GetTooltipText()
		{
			return this.TooltipText;
		}

		protected override string GetText()
		{
			return this.Text;
		}

		protected override bool CanDrawBackgroundDesignMode()
		{
			// An exact type check, so subclasses get false and do not use the design-mode drawing
			// below.
			return this.GetType() == typeof(ImageDropDownButton);
		}

		protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
		{
			// In the designer an unset border color shows the state: red when checked and green
			// when not.
			Color penColor = this.Checked ? Color.Red : Color.Green;
			Pen borderPen = new Pen(this.BorderColor.IsEmpty ? penColor : this.BorderColor);
			try
			{
				using (SolidBrush backgroundBrush = new SolidBrush(this.BackColor))
				{
					g.DrawRoundRectangle(new RoundRectangleArgs
					{
						Rectangle = rect,
						CornerRadius = this.CornerRadius,
						DrawBackground = !backgroundBrush.Color.IsEmpty,
						BackgroundBrush = backgroundBrush,
						DrawBorder = !borderPen.Color.IsEmpty,
						BorderPen = borderPen,
						ScaleX = DpiEx.ScaleX,
						ScaleY = DpiEx.ScaleY
					});
				}
				// The arrow strip is the rightmost scaled DropDownButtonWidth; a negative width
				// falls back to the right quarter. For a 100-wide rect at a scale of 1, width 16
				// puts its left edge at 84, and width -1 puts it at 75.
				RectangleF dropDownButtonArea = RectangleF.FromLTRB(this.DropDownButtonWidth >= 0 ? rect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : rect.Left + rect.Width * 0.75f, rect.Top, rect.Right, rect.Bottom);
				// Heights below 1 give 0, which selects the small fallback triangle in the else
				// branch below.
				float triangleHeight = this.DropDownTriangleHeight >= 1f ? this.DropDownTriangleHeight.Clamp(1, float.MaxValue).GetScaledValue(DpiEx.ScaleXY.X) : 0;
				g.DrawLine(borderPen, new PointF(dropDownButtonArea.Left, dropDownButtonArea.Top), new PointF(dropDownButtonArea.Left, dropDownButtonArea.Bottom - 1));
				if (triangleHeight > 0)
				{
					// dir flips the triangle. At -1 the two top corners move to the lower y and
					// the tip to the upper y, so a checked button shows an upward arrow.
					int dir = this.Checked ? -1 : 1;
					PointF left = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2 - triangleHeight, dropDownButtonArea.Top + (dropDownButtonArea.Height - triangleHeight * dir) / 2);
					PointF right = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2 + triangleHeight, dropDownButtonArea.Top + (dropDownButtonArea.Height - triangleHeight * dir) / 2);
					PointF bottom = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2, dropDownButtonArea.Top + (dropDownButtonArea.Height + triangleHeight * dir) / 2);
					// Keeps a wide triangle inside the strip. With a 16-wide strip and
					// triangleHeight 10 at a scale of 1, the right corner lands at Left+18. dx is
					// then (Left+16-1)-(Left+18) = -3, which moves all three points left until
					// that corner sits one pixel inside the right edge.
					if (right.X > dropDownButtonArea.Right)
					{
						float dx = dropDownButtonArea.Right - 1.0f.GetScaledValue(DpiEx.ScaleXY.X) - right.X;
						left.X += dx;
						right.X += dx;
						bottom.X += dx;
					}
					g.DrawPolygon(borderPen, new[]
					{
						left, right, bottom
					});
				}
				else
				{
					// This fixed 4-unit triangle is centered on the whole rect near its top rather
					// than in the strip, and dir of plus or minus one half sets which way it
					// points.
					float triangleSize = 4f.GetScaledValue(DpiEx.ScaleXY.X);
					float dir = this.Checked ? -1.0f / 2 : 1.0f / 2;
					PointF left = new PointF(rect.Left + rect.Width / 2 - triangleSize, rect.Top + triangleSize * 2 - triangleSize * dir);
					PointF right = new PointF(rect.Left + rect.Width / 2 + triangleSize, rect.Top + triangleSize * 2 - triangleSize * dir);
					PointF bottom = new PointF(rect.Left + rect.Width / 2, rect.Top + triangleSize * 2 + triangleSize * dir);

					g.DrawPolygon(borderPen, new[]
					{
						left, right, bottom
					});
				}
			}
			finally
			{
				if (borderPen != null)
					((IDisposable)borderPen).Dispose();
			}
		}

		/// <summary>
		/// Paints the base background first, then the optional split separator, then the arrow, so
		/// the arrow is drawn over both.
		/// </summary>
		protected override void DrawBackground(Graphics g, RectangleF rect)
		{
			base.DrawBackground(g, rect);
			RectangleF dropDownButtonArea = RectangleF.FromLTRB(this.DropDownButtonWidth >= 0 ? rect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : rect.Left + rect.Width * 0.75f, rect.Top, rect.Right, rect.Bottom);
			RectangleF buttonArea = RectangleF.FromLTRB(rect.Left, rect.Top, dropDownButtonArea.Left, rect.Bottom);
			float triangleHeight = this.DropDownTriangleHeight >= 1f ? this.DropDownTriangleHeight.Clamp(1, float.MaxValue).GetScaledValue(DpiEx.ScaleXY.X) : 0;
			if (this.SplitMode)
			{
				// In split mode the separator is shown only while the button is checked or not in
				// its normal state, so a resting button shows no divider.
				if (this.Checked || !this.IsNormal)
				{
					// The separator is sized to the image height, else the measured text height,
					// else the full area, and it extends one scaled pixel beyond that at each end.
					float imageHeight = buttonArea.Height;
					if (this.Image != null)
					{
						imageHeight = this.Image.Height;
					}
					else if (!string.IsNullOrEmpty(this.Text))
					{
						imageHeight = g.MeasureString(this.Text, this.Font).Height;
					}
					using (Pen separatorColorPen = new Pen(this.SeparatorLineColor))
					{
						g.DrawLine(separatorColorPen, new PointF(dropDownButtonArea.Left, (buttonArea.Top + (buttonArea.Height - imageHeight) / 2) - 1.0f.GetScaledValue(DpiEx.ScaleXY.Y)), new PointF(dropDownButtonArea.Left, ((buttonArea.Height + imageHeight) / 2) + 1.0f.GetScaledValue(DpiEx.ScaleXY.Y)));
					}
				}
			}
			if (triangleHeight > 0)
			{
				Image dropDownButtonImage = this.GetDropDownButtonImage();
				if (dropDownButtonImage != null)
				{
					// The arrow image is drawn triangleHeight tall with its aspect ratio kept and
					// is centered in the strip. A 12x8 image with triangleHeight 6 is drawn 9x6.
					SizeF dropDownImageSize = new SizeF(triangleHeight * dropDownButtonImage.Width / dropDownButtonImage.Height, triangleHeight);
					g.DrawImage(dropDownButtonImage, Rectangle.Round(new RectangleF(new PointF(dropDownButtonArea.Left + (dropDownButtonArea.Width - dropDownImageSize.Width) / 2, dropDownButtonArea.Top + (dropDownButtonArea.Height - dropDownImageSize.Height) / 2), dropDownImageSize)));
				}
				else
				{
					// The fallback arrow uses ControlDarkDark, half transparent when disabled.
					// Unlike the design-mode triangle it always points down.
					using (SolidBrush brush = new SolidBrush(Color.FromArgb(this.Disabled || !this.Enabled ? 128 : 255, SystemColors.ControlDarkDark)))
					{
						PointF left = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2 - triangleHeight, dropDownButtonArea.Top + (dropDownButtonArea.Height - triangleHeight) / 2);
						PointF right = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2 + triangleHeight, dropDownButtonArea.Top + (dropDownButtonArea.Height - triangleHeight) / 2);
						PointF bottom = new PointF(dropDownButtonArea.Left + dropDownButtonArea.Width / 2, dropDownButtonArea.Top + (dropDownButtonArea.Height + triangleHeight) / 2);
						if (right.X > dropDownButtonArea.Right)
						{
							float dx = dropDownButtonArea.Right - 1.0f.GetScaledValue(DpiEx.ScaleXY.X) - right.X;
							left.X += dx;
							right.X += dx;
							bottom.X += dx;
						}
						g.FillPolygon(brush, new[]
						{
							left, right, bottom
						});
					}
				}
			}
		}

		protected override void OnMouseDown(MouseEventArgs mevent)
		{
			// While Disabled the press is ignored entirely, including the base handling.
			if (!this.Disabled)
			{
				Point mouseLocation = this.PointToClient(MousePosition);
				MouseButtons mouseButtons = MouseButtons;
				Rectangle borderArea = this.ClientRectangle;
				// Hit-testing uses the client area minus PaddingExtra, so presses on the padding
				// reach neither area.
				Rectangle contentRect = Rectangle.FromLTRB(borderArea.Left + this.PaddingExtra.Left,
					borderArea.Top + this.PaddingExtra.Top,
					borderArea.Right - this.PaddingExtra.Right,
					borderArea.Bottom - this.PaddingExtra.Bottom);
                // This mirrors the painting split, except that a width of exactly 0 also selects
                // the right quarter here.
                RectangleF dropDownButtonArea = RectangleF.FromLTRB(this.DropDownButtonWidth > 0 ? contentRect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : contentRect.Left + contentRect.Width * 0.75f, contentRect.Top, contentRect.Right, contentRect.Bottom);
				RectangleF buttonArea = RectangleF.FromLTRB(contentRect.Left, contentRect.Top, dropDownButtonArea.Left, contentRect.Bottom);
				if (buttonArea.Contains(mouseLocation))
				{
					// In split mode only the arrow strip opens the drop-down and the main area
					// raises ButtonClick; otherwise the whole button opens it.
					if (this.SplitMode)
					{
						this.OnButtonClick(new MouseEventArgs(mouseButtons, 1, mouseLocation.X, mouseLocation.Y, 0));
					}
					else
					{
						this.ShowDropDown();
					}
				}
				else if (dropDownButtonArea.Contains(mouseLocation))
				{
					this.ShowDropDown();
				}
				// The base handler runs after the drop-down has been shown or closed.
				base.OnMouseDown(mevent);
			}
		}

		/// <summary>
		/// Toggles the drop-down: when unchecked it opens the form or menu, and when checked it
		/// closes the menu. The open and close events then set the checked state.
		/// </summary>
		public void ShowDropDown()
		{
			if (!this.Checked)
			{
				Form form = this.FindForm();
				Form dropDown = null;
				if (this.ShowAsForm)
				{
					if (this.DropDownForm == null && !this.DropDownMenuItems.IsNullOrEmpty())
					{
						this.DropDownForm = null;
					}
					dropDown = this.DropDownForm;
				}
				// A configured form takes priority over the menu and is shown owned by this
				// button's form.
				if (dropDown != null)
				{
					dropDown.Show(form);
				}
				else if (this.DropDownMenu != null)
				{
					Control dropDownControl = this.DropDownSource ?? this;
					ToolStripDropDownDirection dir = this.DropDownDirection;
					// A position given for an explicit DropDownSource is used as-is in that
					// control's coordinates; the button's own position is DPI-scaled first.
					Point position = this.DropDownSource != null ? this.DropDownPosition : this.DropDownPosition.GetScaledPoint();
					// Automatic placement happens only with no explicit source, the Default
					// direction and a parent form. Comparing the button's center with the form's
					// center opens the menu toward the middle of the form: leftward on the right
					// half and upward on the lower half.
					if (this.DropDownSource == null && dir == ToolStripDropDownDirection.Default && form != null)
					{
						Rectangle screenBounds = form.Bounds;
						Point screenMiddleOfParent = new Point(screenBounds.Left + screenBounds.Width/2,
							screenBounds.Top + screenBounds.Height/2);
						Point screenMiddleOfButton = this.PointToScreen(new Point(this.Width/2, this.Height/2));
						Size childSize = this.DropDownMenu.GetPreferredSize(Size.Empty);
						int screenSpacingX = 2.GetScaledValue(DpiEx.ScaleXY.X);
						// The form bounds are shrunk by a scaled 2 pixels on each side and turned
						// into button coordinates, giving the limit used to clamp the menu anchor.
						screenBounds.Inflate(-screenSpacingX, -screenSpacingX);
						Rectangle clientBounds = this.RectangleToClient(screenBounds);
						if (screenMiddleOfButton.X > screenMiddleOfParent.X)
						{
							if (screenMiddleOfButton.Y > screenMiddleOfParent.Y)
							{
								dir = ToolStripDropDownDirection.AboveLeft;
								// For a leftward menu the x is its right edge, centered on the
								// button and clamped to the form. A 40-wide button with a 120-wide
								// menu gives min(20+60, right) = 80, so the menu spans -40 to 80.
								position = new Point(Math.Min(this.Width/2 + childSize.Width/2,
									clientBounds.Right),
									(-2).GetScaledValue(DpiEx.ScaleXY.X) + this.PaddingExtra.Top);
							}
							else
							{
								dir = ToolStripDropDownDirection.BelowLeft;
								position = new Point(Math.Min(this.Width/2 + childSize.Width/2,
									clientBounds.Right),
									this.Height + 2.GetScaledValue(DpiEx.ScaleXY.X) - this.PaddingExtra.Bottom);
							}
						}
						else
						{
							if (screenMiddleOfButton.Y > screenMiddleOfParent.Y)
							{
								dir = ToolStripDropDownDirection.AboveRight;
								// For a rightward menu the x is its left edge: 20-60 = -40 for the
								// same sizes, raised to the form's left limit if that is larger.
								position = new Point(Math.Max(this.Width/2 - childSize.Width/2, clientBounds.Left),
									(-2).GetScaledValue(DpiEx.ScaleXY.X) + this.PaddingExtra.Top);
							}
							else
							{
								dir = ToolStripDropDownDirection.BelowRight;
								position = new Point(Math.Max(this.Width/2 - childSize.Width/2, clientBounds.Left),
									this.Height + 2.GetScaledValue(DpiEx.ScaleXY.X) - this.PaddingExtra.Bottom);
							}
						}
					}

					this.DropDownMenu.Show(dropDownControl, position, dir);
				}
			}
			else
			{
				// Closing through the menu raises Closed, which clears the checked state; a shown
				// DropDownForm is not hidden here.
				if (this.DropDownMenu != null)
				{
					this.DropDownMenu.Close();
				}
			}
		}

		internal override LayoutData GetLayoutData(string text = null)
		{
			LayoutOptions options = LayoutOptions.CommonLayout(this, text);
			// The right padding reserves the scaled arrow-strip width, so text and image are laid
			// out only in the main area. A non-positive width reserves nothing.
			options.borderSize = this.BorderThickness + 1;
			options.paddingSize = 1;
			options.focusOddEvenFixup = false;
			options.textOffset = true;
			options.shadowedText = SystemInformation.HighContrast;
			options.paddingReserved = new Padding(0, 0, Convert.ToInt32(this.DropDownButtonWidth > 0 ? this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : 0), 0);
			return options.Layout();
		}

		public override Size GetPreferredSize(Size proposedSize)
		{
			Size baseSize = base.GetPreferredSize(proposedSize);
			// The preferred width grows by the scaled strip width, or by a third of the base width
			// when DropDownButtonWidth is 0 or less. A 90-wide base then becomes 120.
			return new Size(baseSize.Width + Convert.ToInt32(this.DropDownButtonWidth > 0 ? this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : baseSize.Width / 3.0f), baseSize.Height);
		}
        
		#region Leaved Issue 
		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color NormalForeColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DownForeColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color HoverForeColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DisableForeColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color NormalBackColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DownBackColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color HoverBackColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DisableBackColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color NormalBorderColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DownBorderColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color HoverBorderColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Color DisableBorderColorChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image NormalImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image DownImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image HoverImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image DisableImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image NormalBackgroundImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image DownBackgroundImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image HoverBackgroundImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public Image DisableBackgroundImageChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public string TooltipTextChecked { private get; set; }

		[Bindable(false)]
		[Browsable(false)]
		[SettingsBindable(false)]
		public string TextChecked { private get; set; }
        #endregion
    }
}
