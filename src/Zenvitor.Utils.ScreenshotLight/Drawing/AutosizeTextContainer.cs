/*
 * A text annotation on the screenshot surface. It is edited in a floating WPF text window, and
 * when not being edited it is shown as a bitmap snapshot of that window. Selecting the element, or
 * releasing a press made inside its inner area, opens the window over the element. Deselecting
 * either takes a snapshot and hides the window, or removes the element if the text is empty. The
 * element's size follows the window's reported size plus padding and is clamped to the canvas.
 * Font and color fields reach the window through a six-bit mask, and the window position comes
 * from the element location converted to screen and DPI units.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.WPF;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	[Serializable]
	internal class AutosizeTextContainer : DrawableContainer, ITextContainer {
		/// <summary>
		/// Gap in pixels between the element's edges and the text. Drawing, sizing and window
		/// placement multiply it by the whole part of ShowScale/100, so ShowScale 200 gives 12.
		/// Hover bands, press tests and click placement use it unscaled.
		/// </summary>
		[NonSerialized]
		static readonly int padding = 6;

		/// <summary>
		/// Set when a press lands inside the padded inner area, so the matching mouse up reopens
		/// the editor; presses on the border band leave it false.
		/// </summary>
		[NonSerialized]
		bool mouseDownedThis;
		/// <summary>
		/// Guards InitializeTextBox so the window owner is set and its events are subscribed only
		/// once.
		/// </summary>
		[NonSerialized]
		bool txtboxInitialized;
		/// <summary>
		/// Snapshot of the rendered text, taken when editing ends. Draw paints it only while it
		/// exists, and EnableEdit disposes it so no stale image sits under the live window.
		/// </summary>
		[NonSerialized]
		Bitmap tempBmp;
		[NonSerialized]
		bool mouseHover;

		/// <summary>
		/// The text itself; it is serialized with the element and copied into the new window after
		/// deserialization.
		/// </summary>
		private string text = "";
		public string Text
		{
			get {
				return text;
			}
			set {
				ChangeText(value, false);
			}
		}
        /// <summary>
        /// Field initializers do not run when the formatter restores an object, so OnDeserialized
        /// creates this window again.
        /// </summary>
        [NonSerialized]
        private object txtBoxWindow = new Zenvitor.Utils.ScreenshotLight.WPF.TextInputWindow();

        /// <summary>
        /// The WPF edit window. The field is typed object so this class loads without WPF (Mono):
        /// the other tools' code tests elements against it.
        /// </summary>
        private Zenvitor.Utils.ScreenshotLight.WPF.TextInputWindow txtBox
        {
            get { return (Zenvitor.Utils.ScreenshotLight.WPF.TextInputWindow)txtBoxWindow; }
        }

        /// <summary>
        /// Invalidates only when the value actually flips, so repeated mouse moves in the same
        /// state cause no repaint.
        /// </summary>
        public bool MouseHover
		{
			get { return mouseHover; }
			set {
				if (mouseHover != value) {
					mouseHover = value;
					Invalidate();
				}
			}
		}

		protected override Color SelectionBorderColor
		{
			get { return Color.FromArgb(40, 163, 255); }
		}

		/// <summary>
		/// Registers the font and color fields with their defaults (red, size 16, caption font
		/// family, no styling) before Initialize reads them into the window.
		/// </summary>
		public AutosizeTextContainer(Surface parent) : base(parent) {
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, false);
			AddField(GetType(), FieldType.FONT_ITALIC, false, false);
			AddField(GetType(), FieldType.FONT_BOLD, false, false);
			AddField(GetType(), FieldType.FONT_UNDERLINE, false, false);
			AddField(GetType(), FieldType.FONT_FAMILY, SystemFonts.CaptionFont.FontFamily.Name, false);
			AddField(GetType(), FieldType.FONT_SIZE, 16f, false);
			Initialize();
		}

		/// <summary>
		/// Stores the text, mirrors it into the edit window and raises PropertyChanged, but only
		/// when the text differs; assigning the same string does nothing.
		/// </summary>
		public virtual void ChangeText(string newText, bool allowUndoable)
        {
            if (text != newText)
            {
                text = newText;

                txtBox.Text = newText;
                OnPropertyChanged("Text");
			}
		}

		/// <summary>
		/// Rebuilds the window and restores its text, then runs Initialize to push the field values
		/// and subscribe the handlers again.
		/// </summary>
		[OnDeserialized]
		void OnDeserialized(StreamingContext context) {
			txtBoxWindow = new Zenvitor.Utils.ScreenshotLight.WPF.TextInputWindow();
			txtBox.Text = text;
			Initialize();
		}

		/// <summary>
		/// The selection border is drawn only in EDIT mode, for a selected or hovered element;
		/// other render modes show only the snapshot.
		/// </summary>
		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode) {
			Rectangle drawingRect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
			if (Selected || MouseHover) {
				if (renderMode == RenderMode.EDIT) {
					DrawSelectionBorder(graphics, drawingRect);
				}
			}
			if (tempBmp != null) {
				// The snapshot is stretched into the bounds minus the scaled padding on each side,
				// matching the inset UpdateSize adds around the window size.
				int scaledPadding = padding * (int)(ShowScale / 100f);
				graphics.DrawImage(tempBmp, Left + scaledPadding, Top + scaledPadding, Width - scaledPadding * 2, Height-scaledPadding*2);
			}
		}

		/// <summary>
		/// A click inside the canvas places the element 6 pixels left of and 16 above the pointer
		/// and opens the editor at once; the return value is true either way.
		/// </summary>
		public override bool HandleMouseDown(int x, int y) {
			if (parent.CanvasRectangle.Contains(x, y)) {
				Left = boundsBeforeResize.X = x - padding;
				Top = boundsBeforeResize.Y = y - 16;
				EnableEdit();
			}
			return true;
		}

		public override void OnMouseMove(MouseEventArgs e)
		{
			if (parent == null)
			{
				return;
			}

			// Hover tracking runs only when no tool or the text tool is active, so other tools
			// never get the text cursors.
			if (parent.DrawingMode == DrawingModes.None || parent.DrawingMode == DrawingModes.Text)
			{
				MouseHover = Contains(e.X, e.Y);

				if (MouseHover)
				{
					Rectangle rect = Bounds;
					// A band of padding width along the edge shows the move cursor and the inner
					// area shows the text cursor. For 100x40 bounds the inner rectangle is 88x28.
					rect.Inflate(-padding, -padding);

					if (rect.Contains(e.Location))
					{
						parent.Cursor = CustomCursors.Text;
					}
					else
					{
						parent.Cursor = Cursors.SizeAll;
					}
				}
			}
		}

		/// <summary>
		/// Base handling runs first; the flag records only presses in the inner area.
		/// </summary>
		public override void OnMouseDown(MouseEventArgs e) {
			base.OnMouseDown (e);

			Rectangle innerRect = Bounds;
			innerRect.Inflate(-padding, -padding);
			if (innerRect.Contains(e.X, e.Y)) {
				mouseDownedThis = true;
			}
		}

		public override void OnMouseUp(MouseEventArgs e)
        {
			base.OnMouseUp (e);

			// The flag is cleared before reopening, so a later release without a new inner press
			// does not reopen the editor.
			if (mouseDownedThis) {
				mouseDownedThis = false;
				EnableEdit();
			}
		}

		public override bool ClickableAt(int x, int y) {
			return GuiRectangle.GetGuiRectangle(Left, Top, Width, Height).Contains(x, y);
		}

		/// <summary>
		/// Keeps the floating window over the element after it moves.
		/// </summary>
		public override void OnLocateChanged() {
			base.OnLocateChanged ();

			UpdateTextBoxLocation();
		}

		/// <summary>
		/// Selection drives editing. Selecting opens the window. Deselecting with empty text
		/// removes the element through Flatten, and deselecting with text snapshots it, hides the
		/// window and clears hover.
		/// </summary>
		private void TextContainer_PropertyChanged(object sender, PropertyChangedEventArgs e) {
			if (e.PropertyName == "Selected") {
				if (Selected)
				{
					EnableEdit();
				}
				else
				{
					if (string.IsNullOrEmpty(txtBox.Text))
					{
						Flatten();
					}
					else
					{
						DisableEdit();

						MouseHover = false;
					}
				}
			}
		}

		/// <summary>
		/// Each field maps to one bit so only the matching window property is refreshed: family 32,
		/// bold 16, italic 8, underline 4, size 2, color 1.
		/// </summary>
		private void TextContainer_FieldChanged(object sender, FieldChangedEventArgs e) {
			if (e.Field.FieldType == FieldType.FONT_FAMILY) {
				UpdateFromFieldValue(1 << 5);
			} else if (e.Field.FieldType == FieldType.FONT_BOLD) {
				UpdateFromFieldValue(1 << 4);
			} else if (e.Field.FieldType == FieldType.FONT_ITALIC) {
				UpdateFromFieldValue(1 << 3);
			} else if (e.Field.FieldType == FieldType.FONT_UNDERLINE) {
				UpdateFromFieldValue(1 << 2);
			} else if (e.Field.FieldType == FieldType.FONT_SIZE) {
				UpdateFromFieldValue(1 << 1);
			} else if (e.Field.FieldType == FieldType.LINE_COLOR) {
				UpdateFromFieldValue(1 << 0);
			}
		}

		/// <summary>
		/// Shared by the constructor and deserialization. The mask 63 sets all six bits, so every
		/// field value reaches the window before the handlers start reacting to changes.
		/// </summary>
		private void Initialize()
        {
            EnableGrippers = false;
            DrawOnClick = true;
			AutoSize = true;
			CanCopy = false;
			UpdateFromFieldValue(1 << 5 | 1 << 4 | 1 << 3 | 1 << 2 | 1 << 1 | 1 << 0);
			PropertyChanged += new PropertyChangedEventHandler(TextContainer_PropertyChanged);
			FieldChanged += new FieldChangedEventHandler(TextContainer_FieldChanged);
		}

		private void UpdateFromFieldValue(int mask)
		{
			if((mask & 1 << 5) > 0)
			{
				txtBox.TextFontFamily = GetFieldValueAsString(FieldType.FONT_FAMILY);
			}
			if ((mask & 1 << 4) > 0) {
				txtBox.TextFontBold = GetFieldValueAsBool(FieldType.FONT_BOLD);
			}
			if ((mask & 1 << 3) > 0) {
				txtBox.TextFontItalic = GetFieldValueAsBool(FieldType.FONT_ITALIC);
			}
			if ((mask & 1 << 2) > 0) {
				txtBox.TextFontUnderline = GetFieldValueAsBool(FieldType.FONT_UNDERLINE);
			}
			if ((mask & 1 << 1) > 0) {
				txtBox.TextFontSize = GetFieldValueAsFloat(FieldType.FONT_SIZE);
			}
			// The alpha channel of the line color is dropped; the window receives only red, green
			// and blue.
			if ((mask & 1 << 0) > 0) {
                var remotePackageColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
                txtBox.TextColor = System.Windows.Media.Color.FromRgb(remotePackageColor.R, remotePackageColor.G, remotePackageColor.B);
			}
		}

		/// <summary>
		/// The steps run in order. The window is set up once, then the parent's keys and new
		/// elements are locked and the old snapshot is dropped. The window is then positioned and
		/// shown, the element is sized from the shown window, and focus moves to it for typing.
		/// </summary>
		private void EnableEdit() 
		{
			if (!txtboxInitialized) {
                InitializeTextBox();
			}

			if (parent != null) {
				parent.KeysLocked = true;
				parent.CanDrawNewElement = false;
			}

			if(tempBmp != null)
			{
				tempBmp.Dispose();
				tempBmp = null;
			}

			UpdateTextBoxLocation();
            txtBox.Show();
            UpdateSize(txtBox.Width, txtBox.Height);
			txtBox.Focus();
		}

		/// <summary>
		/// The snapshot is taken before the window is hidden, then the parent flags set by
		/// EnableEdit are released.
		/// </summary>
		private void DisableEdit() {
			DrawToTempBmp();
            txtBox.Hide();

			if (parent != null) {
				parent.KeysLocked = false;
				parent.CanDrawNewElement = true;
			}
		}

		/// <summary>
		/// A null stream leaves tempBmp null, so Draw paints nothing but the optional border.
		/// </summary>
		private void DrawToTempBmp()
		{
			if (tempBmp != null)
			{
				tempBmp.Dispose();
				tempBmp = null;
			}

            MemoryStream stream = txtBox.SaveToImage();
            if (stream != null)
            {
                // The stream is left open, as GDI+ needs a bitmap's source stream for the bitmap's
                // whole lifetime.
                tempBmp = new System.Drawing.Bitmap(stream);
            }
        }

		/// <summary>
		/// With text, the parent flattens the element into the image; with empty text, the editor
		/// is closed and the element is removed.
		/// </summary>
		private void Flatten()
		{
			if (!string.IsNullOrEmpty(txtBox.Text))
			{
				parent?.FlattenElement(this);
			}
			else
			{
				DisableEdit();
				parent?.RemoveElement(this, false);
			}
		}

		/// <summary>
		/// The window is owned by the surface handle and takes the top-most state of the surface's
		/// form. It then gets its maximum size from the canvas before its events are hooked.
		/// </summary>
		private void InitializeTextBox()
        {
            txtBox.SetOwner(parent?.Handle, parent.FindForm()?.TopMost);
            UpdateTextBoxMax();
            txtBox.WindowSizeChanged += TxtBox_SizeChanged;
            txtBox.EscapePressed += TxtBox_EscapePressed;
            txtboxInitialized = true;
        }

		/// <summary>
		/// Escape ends editing by deselecting, which runs the Selected branch of
		/// TextContainer_PropertyChanged.
		/// </summary>
		private void TxtBox_EscapePressed()
        {
            Selected = false;
        }

		/// <summary>
		/// Runs whenever the window resizes itself as text is typed; the parent refresh repaints
		/// the new bounds.
		/// </summary>
		private void TxtBox_SizeChanged(double winWidth, double winHeight) {
			UpdateSize(winWidth, winHeight);
			parent?.Refresh();
		}

        /// <summary>
        /// Converts window units to pixels with the DPI factors, adds padding on both sides, then
        /// pulls the element back inside the canvas. A 200x50 window at factor 1.5 and ShowScale
        /// 100 gives Width 312 and Height 87. With the canvas right edge at 800 and Left at 700,
        /// Left becomes 488 and the window is moved to follow.
        /// </summary>
        private void UpdateSize(double winWidth, double winHeight)
        {
            int scaledPadding = padding * (int)(ShowScale / 100f);
            Width = (int)(winWidth * DpiProcessor.DpiScaleFactorX) + scaledPadding * 2;
            Height = (int)(winHeight * DpiProcessor.DpiScaleFactorY) + scaledPadding * 2;

            if (parent != null)
            {
                bool changed = false;
                var rect = parent.CanvasRectangle;
                if (Left + Width >= rect.Right)
                {
                    changed = true;
                    Left = rect.Right - Width;
                }
                if (Top + Height >= rect.Bottom)
                {
                    changed = true;
                    Top = rect.Bottom - Height;
                }

                if (changed)
                {
                    UpdateTextBoxLocation();
                }
            }

            Invalidate();
        }

        /// <summary>
        /// Limits the window to the canvas minus padding, in window units; a 1000x600 canvas at
        /// factor 1.25 allows 790.4 by 470.4. The minimum is 80 wide and two font sizes tall, each
        /// capped by those limits.
        /// </summary>
        private void UpdateTextBoxMax()
		{
			int scaledPadding = padding * (int)(ShowScale / 100f);
            var rect = parent.CanvasRectangle;
            txtBox.SetMaxSize((rect.Width - scaledPadding * 2) / DpiProcessor.DpiScaleFactorX, (rect.Height - scaledPadding * 2) / DpiProcessor.DpiScaleFactorY);
            txtBox.SetMinSize(Math.Min(80, txtBox.MaxWidth), Math.Min(txtBox.FontSize * 2, txtBox.MaxHeight));
		}

		/// <summary>
		/// The parent turns the element location into screen pixels, which are offset by the scaled
		/// padding and divided by the DPI factors. Point (400,300) at factor 2 and ShowScale 100
		/// puts the window at (203,153).
		/// </summary>
		private void UpdateTextBoxLocation()
		{
			if (parent != null)
			{
				int scaledPadding = padding * (int)(ShowScale / 100f);
				var pt = parent.PointToScreen(Location);
                txtBox.Left = (pt.X + scaledPadding) / DpiProcessor.DpiScaleFactorX;
                txtBox.Top = (pt.Y + scaledPadding) / DpiProcessor.DpiScaleFactorY;
            }
		}
	}
}
