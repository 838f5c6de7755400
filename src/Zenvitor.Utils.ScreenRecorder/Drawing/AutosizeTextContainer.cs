/*
 * A text element that is edited through an auto-sizing transparent rich text box placed on the
 * parent surface, and drawn into the image otherwise. The constructor registers the font and fill
 * fields, creates the box, wires the events through Initialize, and then applies the font.
 * Deserialization rebuilds the box and the handlers, because the box and the drawing state are not
 * serialized. While the box is visible in EDIT mode, Draw only repaints the box. In any other
 * case, Draw renders either a screen capture of the box or the box content. When the element loses
 * selection, it is flattened into the image, or removed if it has no text.
 */
using System;
using System.Runtime.Serialization;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.ScreenRecorder.Imaging;
using System.Windows.Forms;
using Zenvitor.WinAPI;
using System.ComponentModel;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	[Serializable]
	public class AutosizeTextContainer : TextContainer {
		/// <summary>
		/// Screen capture of the text box, taken when editing ends in CopyScreen mode and drawn by
		/// DrawTextByImage at txtboxImageRect.
		/// </summary>
		[NonSerialized] private Image txtboxImage;
		[NonSerialized] private Rectangle txtboxImageRect;
		/// <summary>
		/// Selects the render path in Draw; it is not serialized, so OnDeserialized resets it to
		/// FomateRange.
		/// </summary>
		[NonSerialized] private DrawType drawType = DrawType.FomateRange;
		private enum DrawType
		{
			CopyScreen,
			FomateRange
		}

		/// <summary>
		/// UpdateTextFont runs last, after Initialize has created the box and subscribed the
		/// field-change handler.
		/// </summary>
		public AutosizeTextContainer(Surface parent) : base(parent) {	
			AddField(GetType(), FieldType.FILL_COLOR, Color.Transparent, false);
			AddField(GetType(), FieldType.FONT_ITALIC, false, false);
			AddField(GetType(), FieldType.FONT_BOLD, false, false);
			AddField(GetType(), FieldType.FONT_UNDERLINE, false, false);
			AddField(GetType(), FieldType.FONT_FAMILY, FontFamily.GenericSansSerif.Name, false);
			AddField(GetType(), FieldType.FONT_SIZE, (float) 18, false);
            
			txtBox = new AutoSizeTransparentTextBox();
			Initialize();
            UpdateTextFont();
		}
		
		[OnDeserialized()]
		private void OnDeserialized(StreamingContext context) {
			drawType = DrawType.FomateRange;
			txtBox = new AutoSizeTransparentTextBox();
			Initialize();
		}
		
		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode) {			
			Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);

			if (Selected && renderMode == RenderMode.EDIT) {
				DrawSelectionBorder(graphics, rect);
			}
            
			// In EDIT mode the live control shows the text, so element drawing is skipped. In
			// other modes, editing is ended first so the text is rendered into the image rather
			// than left in the control.
			if (txtBox.Visible) {
				if (renderMode == RenderMode.EDIT) {
					txtBox.Invalidate();
					return;
				} else {
					DisableEdit();
				}
			}
			
			if (drawType == DrawType.CopyScreen) {
				DrawTextByImage(graphics);
			} else {
				DrawTextByTextBoxContent(graphics, bmp);
			}
		}
		
		/// <summary>
		/// Places the element so that the click point sits 6 px right of and 16 px below its
		/// top-left corner. For example, a click at (100,50) gives Left 94 and Top 34. Returns true
		/// even when the click is outside the canvas.
		/// </summary>
		public override bool HandleMouseDown(int x, int y) {
			if (parent.CanvasRectangle.Contains(x, y)) {
				Left = boundsBeforeResize.X = x - 6;
				Top = boundsBeforeResize.Y = y - 16;
				OnLocateChanged();
				EnableEdit();
			}
			return true;
		}

		public override void HandleMouseUp(int x, int y) {
			UpdateTextBoxBounds();
		}

		/// <summary>
		/// Deselecting fires PropertyChanged("Selected"), which leads to Flatten.
		/// </summary>
		public override void OnMouseDown(MouseEventArgs e) {
			base.OnMouseDown(e);
			if (!Contains(e.X, e.Y)) {
				parent.DeselectElement(this);
			}
		}

		private void TextContainer_PropertyChanged(object sender, PropertyChangedEventArgs e) {
			if (e.PropertyName.Equals("Selected")) {
				if (!Selected) {
					Flatten();
				}
			}
		}

		/// <summary>
		/// Any of the five font fields rebuilds the font; LINE_COLOR is the text color; every field
		/// change repaints.
		/// </summary>
		private void TextContainer_FieldChanged(object sender, FieldChangedEventArgs e) {
			if (e.Field.FieldType == FieldType.FONT_FAMILY || e.Field.FieldType == FieldType.FONT_BOLD || e.Field.FieldType == FieldType.FONT_ITALIC || e.Field.FieldType == FieldType.FONT_UNDERLINE || e.Field.FieldType == FieldType.FONT_SIZE) {
				UpdateTextFont();
			}
			else if (e.Field.FieldType == FieldType.LINE_COLOR)
			{
				txtBox.ForeColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
			}
			
			Invalidate();
		}
		
		/// <summary>
		/// SuppressKeyPress keeps Escape from reaching the rich text box after editing has ended.
		/// </summary>
		private void txtBox_KeyDown(object sender, KeyEventArgs e) {
			if (e.KeyCode == Keys.Escape) {
				DisableEdit();
				if (parent != null) {
					parent.DeselectElement(this);
				}
				e.SuppressKeyPress = true;
			}
		}

		/// <summary>
		/// The element size follows the box plus padding on each side; with padding 2, an 80x20 box
		/// gives 84x24. The old bounds are inflated by 5 px so that shrinking also erases the
		/// previous border area.
		/// </summary>
		private void txtBox_SizeChanged(object sender, EventArgs e) {
			Rectangle oldBounds = Bounds;
			oldBounds.Inflate(5, 5);
			Width = txtBox.Width + padding*2;
			Height = txtBox.Height + padding*2;
			if (parent != null) {
				parent.Invalidate(oldBounds);
				Invalidate();
			}
		}

		private void Initialize() {
			EnableGrippers = false;
			DrawOnClick = true;
			AutoSize = true;
			CanCopy = false;
			
			InitializeTextBox();
			UpdateTextBoxBounds();
			
			PropertyChanged += new PropertyChangedEventHandler(TextContainer_PropertyChanged);
			FieldChanged += new FieldChangedEventHandler(TextContainer_FieldChanged);
		}
		
		private void InitializeTextBox() {
			txtBox.AcceptsTab = true;
			txtBox.WordWrap = true;
			txtBox.ImeMode = ImeMode.On;			
			// Two-way binding keeps the element's Text in sync with what is typed.
			txtBox.DataBindings.Add("Text", this, "Text");
			txtBox.KeyDown += new KeyEventHandler(txtBox_KeyDown);
			txtBox.SizeChanged += new EventHandler(txtBox_SizeChanged);
	        txtBox.BorderStyle = BorderStyle.None;
	        txtBox.Visible = false;
	        txtBox.ScrollBars = RichTextBoxScrollBars.None;
	        txtBox.ForeColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
	        txtBox.Cursor = CustomCursors.Text;
		}
		
		/// <summary>
		/// No editing for a zero-sized or parentless element. KeysLocked stops surface shortcuts
		/// from consuming typed keys, and CanDrawNewElement stops clicks from starting new elements
		/// while the box is open.
		/// </summary>
		protected override void EnableEdit() {
			if (Width == 0 || Height == 0) {
				return;
			}

			if (parent == null) {
				return;
			}
			parent.KeysLocked = true;
			parent.CanDrawNewElement = false;
			
			if (!parent.Controls.Contains(txtBox)) {
				parent.Controls.Add(txtBox);
			}
			
			if (font != null) {
				txtBox.Font = font;
			}
			
			txtBox.Show();

			txtBox.Focus();
		}
		
		protected override void DisableEdit() {
			if (parent == null) {
				return;
			}
				
				// The capture must come before Hide, because it copies the box's visible pixels
				// from the screen.
				if (drawType == DrawType.CopyScreen) {
					UpdateTextboxImage();
				}
			parent.Focus();
			txtBox.Hide();
				parent.KeysLocked = false;
			parent.CanDrawNewElement = true;
				if (parent.Controls.Contains(txtBox)) {
					parent.Controls.Remove(txtBox);
				}
		}
		
		/// <summary>
		/// Does nothing unless the box is showing. Empty text or a zero-sized box discards the old
		/// image. A new bitmap is made when the size differs. The pixels are then copied from
		/// screen coordinates obtained through ClientToScreen.
		/// </summary>
		private void UpdateTextboxImage() {
			if (!txtBox.Visible) {
				return;
			}
			User32.HideCaret(txtBox.Handle); // hide the caret, so its not copied to the screen
			if (string.IsNullOrEmpty(txtBox.Text) || txtBox.Width == 0 || txtBox.Height == 0) {
				if (txtboxImage != null) {
					txtboxImage.Dispose();
				}
				txtboxImage = null;
			}
			
			if (txtboxImage == null || txtboxImage.Size != txtBox.Size) {
				txtboxImage = new Bitmap(txtBox.Width, txtBox.Height);
			}
			using (Graphics graphics = Graphics.FromImage(txtboxImage)) {
				txtboxImageRect = GetTxtboxImgRect();
				if (txtboxImageRect.Width <= 0 || txtboxImageRect.Height <= 0) {
					return;
				}
				POINT p = new POINT(txtboxImageRect.Location);
				User32.ClientToScreen(parent.Handle, ref p);
				graphics.CopyFromScreen(p.X, p.Y, 0, 0, txtboxImageRect.Size);
			}
		}
		
		/// <summary>
		/// Example: with Left 10, Top 10, Width 100, Height 30 and padding 2, the inner area is
		/// (12,12)-(108,38). The box rectangle is cut to that area and then to the canvas shrunk by
		/// 1 px on each side.
		/// </summary>
		private Rectangle GetTxtboxImgRect() {
			Rectangle textboxRect = new Rectangle(txtBox.Location, txtBox.Size);
			textboxRect.Intersect(Rectangle.FromLTRB(Left + padding, Top + padding, Left + Width - padding, Top + Height - padding));
			if (parent != null) {
				Rectangle clipRectangle = parent.CanvasRectangle;
				clipRectangle.Inflate(-1, -1);
				textboxRect.Intersect(clipRectangle);
			}
			return textboxRect;
		}
		
		protected void DrawTextByImage(Graphics graphics) {
			if (txtboxImage != null && txtboxImageRect.Width > 0 && txtboxImageRect.Height > 0) {
				graphics.DrawImageUnscaled(txtboxImage, txtboxImageRect.Location);
			}
		}

		/// <summary>
		/// Text is merged into the image; an empty element is closed and removed instead of leaving
		/// an invisible container.
		/// </summary>
		private void Flatten() {
			if (parent != null) {
				if (!string.IsNullOrEmpty(txtBox.Text)) {
					parent.FlattenElement(this);
				} else {
					DisableEdit();
					parent.RemoveElement(this, false);
				}
			}
		}

	}
}
