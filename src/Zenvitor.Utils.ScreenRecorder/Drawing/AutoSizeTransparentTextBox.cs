/*
 * Keeps a transparent text box sized to its text. The TextChanged and FontChanged handlers, hooked
 * up in InitializeComponent, call UpdateSizeWithText or UpdateHeight. These measure the text with
 * GDI+ and clamp the result between MinSize and MaxSize. Width is worked out first. Height is
 * measured again only when the width hits its cap, the text ends in a newline, or the font
 * changes. Ctrl+V is rerouted through the clipboard so that only the string form gets pasted.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.ComponentModel;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	public class AutoSizeTransparentTextBox : TransparentTextBox {
		private IContainer components;
		/// <summary>
		/// Carries NoClip, set in the constructor; both measuring methods share it.
		/// </summary>
		private StringFormat strFormat = new StringFormat();
		
		public AutoSizeTransparentTextBox() {
			// This call is required by the Windows Form Designer.
            InitializeComponent();
			// Four font heights wide by one and a half high; a 20px font gives 80x30. FontChanged
			// recomputes it.
			MinSize = new SizeF(this.Font.Height * 4, this.Font.Height * 1.5f).ToSize();
			// Starts as the primary screen size; callers may set a smaller MaxSize afterwards.
			MaxSize = Screen.PrimaryScreen.Bounds.Size;
			strFormat.FormatFlags |= StringFormatFlags.NoClip;
		}
		
		protected override void HandleCtrlV(){
			// Clears the clipboard and puts back only the text, so Paste inserts plain text.
			// Clipboard or paste exceptions are swallowed, and the box is still resized.
			if (Clipboard.GetDataObject().GetDataPresent(DataFormats.StringFormat)){ 
				string pasteText = (string)Clipboard.GetData(DataFormats.StringFormat);
				if (!string.IsNullOrEmpty(pasteText)) {
					try{
						Clipboard.Clear();
						Clipboard.SetText(pasteText);
						Paste();
						ScrollToCaret();
					}catch{}
					UpdateSizeWithText();					
				}
			}
		}
		
		private void AutoSizeTransparentTextBox_TextChanged(object sender, EventArgs e) {
			// Empty text snaps straight to MinSize without measuring.
			if (string.IsNullOrEmpty(Text)) {
				Size = MinSize;
				return;
			}
			UpdateSizeWithText();
		}

		private void AutoSizeTransparentTextBox_FontChanged(object sender, EventArgs e) {
			MinSize = new SizeF(this.Font.Height * 4, this.Font.Height * 1.5f).ToSize();
			if (Text != "") {
				UpdateHeight();
				UpdateTextLayout();
			} else {
				Size = MinSize;
			}
		}

		private void UpdateSizeWithText() {
			bool setHeight = false;
			using (Graphics g = CreateGraphics()) {				
				SizeF sizef = g.MeasureString(Text, Font, MaxSize.Width, strFormat);
				// Adds MinSize.Width of slack to the measured width; 100px of text with an 80px
				// MinSize gives 180.
				sizef.Width += MinSize.Width;
				Size size = sizef.ToSize();
				if (size.Width < MinSize.Width) {
					Width = MinSize.Width;
				} else if (size.Width > MaxSize.Width) {
					Width = MaxSize.Width;
					setHeight = true;
				} else {
					Width = size.Width;
				}
				// A trailing newline adds a line without widening the text, so the height is
				// updated too.
				if (Text.EndsWith("\n")) {
					setHeight = true;
				}
			}
			if(setHeight) {
				UpdateHeight();
			}
		}

		private void UpdateHeight() {
			int newHeight = Height;
			using (Graphics g = CreateGraphics()) {
				// Measures the wrapped height at the current Width, plus MinSize.Height of slack.
				newHeight = g.MeasureString(Text, Font, Width, strFormat).ToSize().Height + MinSize.Height;
			}
			// Floor of one font height per line plus one; 3 lines at 20px gives 80.
			int lineCount = Font.Height * (Lines.Length + 1);
			if (newHeight < lineCount) {
				newHeight = lineCount;
			}
			if (newHeight < MinSize.Height) {
				newHeight = MinSize.Height;
			} else if (newHeight > MaxSize.Height) {
				newHeight = MaxSize.Height;
			}
			
			// The layout is redone only when the height actually changes.
			if (newHeight != Height) {
				Height = newHeight;
				UpdateTextLayout();
			}
		}
		
		#region Windows Form Designer generated code

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// AutoSizeTransparentTextBox
			// 
			this.FontChanged += new System.EventHandler(this.AutoSizeTransparentTextBox_FontChanged);
			this.TextChanged += new System.EventHandler(this.AutoSizeTransparentTextBox_TextChanged);
			this.ResumeLayout(false);
		}
		#endregion
		#endregion	
	}
}
