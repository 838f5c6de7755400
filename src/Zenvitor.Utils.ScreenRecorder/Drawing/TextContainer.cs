/*
 * Abstract base for annotation shapes that edit text in an overlaid TransparentTextBox and render
 * it from that box. Subclasses supply EnableEdit and DisableEdit and must create txtBox before any
 * bounds or font update, since those methods dereference it without a check. Moving or resizing
 * goes through ApplyBounds or OnLocateChanged, and both reposition the box and clamp it inside the
 * parent canvas. The font is built from the font fields. The container disposes the font and the
 * box.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.WinAPI;
using Zenvitor.Utils.ScreenRecorder.Imaging;
using log4net;

namespace  Zenvitor.Utils.ScreenRecorder.Drawing
{
	[Serializable]
	public abstract class TextContainer : DrawableContainer, ITextContainer {
        /// <summary>
        /// Not serialized, so it is null after deserialization; UpdateTextFont then fetches a
        /// logger itself.
        /// </summary>
        [NonSerialized]
        private ILog log = LogManager.GetLogger(typeof(TextContainer));

        /// <summary>
        /// Owned by this container: disposed in Dispose, cloned in CloneData.
        /// </summary>
        protected Font font;
		[NonSerialized]
		protected TransparentTextBox txtBox;
		[NonSerialized]
		protected static readonly int padding = 6;
		private string text = "";

		protected abstract void EnableEdit();
		protected abstract void DisableEdit();
		
		public TextContainer() {
		}

        public TextContainer(Surface parent) : base(parent) {
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
		}


        public string Text {
			get { return text; }
			set { ChangeText(value, false); }
		}

        public virtual void ChangeText(string newText, bool allowUndoable) {
			// The change notification fires only when the text really differs.
			if (text != newText) {
				text = newText;
				OnPropertyChanged("Text");
			}
		}

        protected override void Dispose(bool disposing) {			
			if (disposing) {
				if (font != null) {
					font.Dispose();
					font = null;
				}
				if (txtBox != null) {
					txtBox.Dispose();
					txtBox = null;
				}
			}
			base.Dispose(disposing);
        }

        public override void ApplyBounds(RectangleF newBounds){
			// Edges are rounded to whole pixels. Bounds that are unchanged return early and leave
			// the text box alone.
			int newLeft = Round(newBounds.Left);
			int newTop = Round(newBounds.Top);
			int newWidth = Round(newBounds.Width);
			int newHeight = Round(newBounds.Height);
			
			// check for invalidate
			if(Left == newLeft && Top == newTop && Width == newWidth && Height == newHeight) {
				return;
			}
			
			Rectangle newGuiRect = GuiRectangle.GetGuiRectangle(newLeft, newTop, newWidth, newHeight);
			Left = newGuiRect.Left;
			Top = newGuiRect.Top;
			Width = newGuiRect.Width;
			Height = newGuiRect.Height;
			
			UpdateTextBoxBounds();
		}
		
		public override bool ClickableAt(int x, int y){
			return GuiRectangle.GetGuiRectangle(Left, Top, Width, Height).Contains(x, y);
		}
		
		public override bool HandleMouseDown(int x, int y){
			// A click inside the canvas places the container's corner 8px left of and 16px above
			// the click, then starts editing. The method returns true either way.
			if(parent.CanvasRectangle.Contains(x, y)){
				Left = boundsBeforeResize.X = x - 8;
				Top = boundsBeforeResize.Y = y - 16;
				OnLocateChanged();
				EnableEdit();
			}
			return true;
		}
		
		public override void OnLocateChanged() {
			base.OnLocateChanged();
			UpdateTextBoxBounds();
		}
		
		protected void UpdateTextBoxBounds(){
			// Scaled padding; ShowScale 150 gives 9.
			int adjPadding = (int)(padding * (ShowScale / 100f));
			txtBox.Left = Left + adjPadding;
			txtBox.Top = Top + adjPadding;
			// The box may reach the canvas's right and bottom edges minus padding. With no parent
			// the earlier MaxSize is kept.
			if(parent != null){
				txtBox.MaxSize = new Size(
					parent.CanvasRectangle.Right - txtBox.Left - adjPadding,
					parent.CanvasRectangle.Bottom - txtBox.Top - adjPadding);
			}

			// At most 30 wide and one font height plus 6 tall, but never larger than MaxSize.
			txtBox.MinSize = new Size(
				Math.Min(30, txtBox.MaxSize.Width),
				Math.Min(txtBox.Font.Height + 6,txtBox.MaxSize.Height));

			int w = Width - (adjPadding * 2);
			// Container size minus padding on both sides, clamped; a 200px-wide container with
			// padding 6 gives 188.
			txtBox.Width = Math.Min(txtBox.MaxSize.Width, Math.Max(txtBox.MinSize.Width, w));
			int h = Height - (adjPadding * 2);
			txtBox.Height = Math.Min(txtBox.MaxSize.Height, Math.Max(txtBox.MinSize.Height, h));
		}
		
		protected void UpdateTextFont(){
			string fontFamily = GetFieldValueAsString(FieldType.FONT_FAMILY);
			bool bBold = GetFieldValueAsBool(FieldType.FONT_BOLD);
			bool bItalic = GetFieldValueAsBool(FieldType.FONT_ITALIC);
			bool bUnderline = GetFieldValueAsBool(FieldType.FONT_UNDERLINE);
			float iFontSize = GetFieldValueAsFloat(FieldType.FONT_SIZE);
			try{
				// Nothing changes when the family is missing or the size is zero.
				if(fontFamily != null && iFontSize != 0) {
					FontStyle fs = FontStyle.Regular;
					bool style_available = false;
					using (FontFamily ff = new FontFamily(fontFamily)) {
						bool bboldAvailable = ff.IsStyleAvailable(FontStyle.Bold);
						if (bBold && bboldAvailable) {
							fs |= FontStyle.Bold;
							style_available = true;
						}
						bool bitalicAvailable = ff.IsStyleAvailable(FontStyle.Italic);
						if (bItalic && bitalicAvailable) {
							fs |= FontStyle.Italic;
							style_available = true;
						}
						bool bunderlineAvailable = ff.IsStyleAvailable(FontStyle.Underline);
						if (bUnderline && bunderlineAvailable) {
							fs |= FontStyle.Underline;
							style_available = true;
						}
						// If none of the requested styles is available, falls back to Regular,
						// then Bold, then Italic. If none of those exists, fs stays Regular.
						if (!style_available) {
							if (ff.IsStyleAvailable(FontStyle.Regular))
								fs = FontStyle.Regular;
							else if (bboldAvailable)
								fs = FontStyle.Bold;
							else if (bitalicAvailable)
								fs = FontStyle.Italic;
						}
						// Pixel units, so FONT_SIZE is taken as a pixel size.
						font = new Font(ff, iFontSize, fs, GraphicsUnit.Pixel);
						txtBox.Font = font;
					}
				}
			} catch(Exception ex) {
                (log ?? LogManager.GetLogger(typeof(TextContainer))).ErrorFormat("Failed to change font, {0}, {1}, {2}, {3}, {4}.",
                    ex.Message, fontFamily, bBold, bItalic, iFontSize);
			}
		}
		
		protected void UpdateTextCursorPosByClick(Point clickedPos){
			// Converts to text-box client coordinates and packs Y into the high 16 bits and X into
			// the low ones; (5,3) becomes 0x00030005. Posted messages are handled later, not
			// inside this call.
			clickedPos.Offset(-txtBox.Location.X, -txtBox.Location.Y);
			uint clickedPosParam = (uint)(clickedPos.Y << 16) + (uint)(clickedPos.X);
			User32.PostMessage(txtBox.Handle, WindowsMessages.WM_LBUTTONDOWN, (IntPtr)1, (IntPtr)(long)clickedPosParam);
			User32.PostMessage(txtBox.Handle, WindowsMessages.WM_LBUTTONUP, (IntPtr)1, (IntPtr)(long)clickedPosParam);
		}
		
		protected void DrawTextByTextBoxContent(Graphics graphics, Bitmap bmp){
			Rectangle r = new Rectangle(txtBox.Location, txtBox.Size);

			// With a bitmap, the same rectangle of it is drawn as the background behind the text.
			if (bmp != null) {
				txtBox.DrawContentWithBackground(graphics, r, bmp, r);
			} else {
				txtBox.DrawContent(graphics, r);
			}
		}
		
		public override void CloneData(Object srcObj){
			base.CloneData(srcObj);
			TextContainer srcCnt = srcObj as TextContainer;
			// For a source of another type, only the base data is copied.
			if(srcCnt != null){
				// The font instance is copied from the source, not shared.
				font = srcCnt.font != null ? (Font)srcCnt.font.Clone() : null;
			}			
		}
	}
}
