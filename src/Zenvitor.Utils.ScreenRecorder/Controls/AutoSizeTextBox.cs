/*
 * Resizes a RichTextBox to fit its text. The width is the measured text width plus a padding of
 * MinSize.Width, kept between MinSize and MaxSize. The height is recomputed only when the width
 * reaches MaxSize, the text ends in a newline, or the font changes. Text, font and Ctrl+V handlers
 * all lead into UpdateSizeWithText or UpdateHeight, and every measurement uses the same NoClip
 * StringFormat. Empty text snaps straight back to MinSize, and any real height change is followed
 * by UpdateTextLayout.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Controls
{
    public class AutoSizeTextBox : RichTextBox
    {
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Shared measuring format. StrFormat returns this same instance, so a caller that alters
        /// it changes every later size measurement.
        /// </summary>
        private StringFormat strFormat = new StringFormat();
        public StringFormat StrFormat
        {
            get
            {
                return strFormat;
            }
        }

        public Size MinSize
        {
            get;
            set;
        }

        public Size MaxSize
        {
            get;
            set;
        }

        public AutoSizeTextBox()
        {
            InitializeComponent();

            // The minimum size follows the font height. For example, Font.Height 16 gives 64 x 24.
            MinSize = new SizeF(this.Font.Height * 4, this.Font.Height * 1.5f).ToSize();
            // By default the box may grow to the full size of the primary screen.
            MaxSize = Screen.PrimaryScreen.Bounds.Size;

            strFormat.FormatFlags |= StringFormatFlags.NoClip;
            strFormat.LineAlignment = StringAlignment.Near;

            this.TextChanged += new EventHandler(OnTextChanged);
            this.FontChanged += new EventHandler(OnFontChanged);
            this.KeyDown += new KeyEventHandler(OnKeyDown);
        }

        private void OnTextChanged(object sender, EventArgs e)
        {
            // Empty text skips measuring and returns directly to the minimum size.
            if (string.IsNullOrEmpty(this.Text))
            {
                this.Size = MinSize;
            }
            else
            {
                UpdateSizeWithText();
            }
        }

        private void OnFontChanged(object sender, EventArgs e)
        {
            // MinSize is recomputed because it depends on the font height. For existing text only
            // the height and layout are refreshed here, not the width.
            MinSize = new SizeF(this.Font.Height * 4, this.Font.Height * 1.5f).ToSize();
            if (this.Text != "")
            {
                UpdateHeight();
                UpdateTextLayout();
            }
            else
            {
                this.Size = MinSize;
            }
        }

        private void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Control && e.KeyCode == Keys.V)
            {
                HandleCtrlV();

                // Marking the key as handled stops the built-in paste, so the text is not inserted
                // a second time.
                e.Handled = true;
            }
        }

        protected void HandleCtrlV()
        {
            // Takes the clipboard string and puts it back as plain text only before pasting, which
            // drops any other clipboard formats. Exceptions from the clipboard or the paste are
            // swallowed, but the resize below still runs.
            var dataObj = Clipboard.GetDataObject();
            if (dataObj.GetDataPresent(DataFormats.StringFormat))
            {
                string szClipTextData = (string)Clipboard.GetData(DataFormats.StringFormat);
                if (!string.IsNullOrEmpty(szClipTextData))
                {
                    try
                    {
                        Clipboard.Clear();
                        Clipboard.SetText(szClipTextData);
                        this.Paste();
                        this.ScrollToCaret();
                    }
                    catch
                    {
                    }
                    UpdateSizeWithText();
                }
            }
        }

        private void UpdateSizeWithText()
        {
            bool bChangeHeight = false;
            using (Graphics g = this.CreateGraphics())
            {
                // The text is measured with wrapping at MaxSize.Width, then MinSize.Width is added
                // as padding. For example, 100 px of text with a 64 px minimum gives a width of
                // 164.
                var size = g.MeasureString(this.Text, this.Font, MaxSize.Width, strFormat);
                size.Width = size.Width + MinSize.Width;

                var newSize = size.ToSize();

                if (newSize.Width < MinSize.Width)
                {
                    this.Width = MinSize.Width;
                }
                else if (newSize.Width > MaxSize.Width)
                {
                    // Once the width is capped, the text wraps, so the height has to follow.
                    this.Width = MaxSize.Width;
                    bChangeHeight = true;
                }
                else
                {
                    this.Width = newSize.Width;
                }

                // A trailing newline adds an empty line that the width does not reflect, so the
                // height is recomputed.
                if (this.Text.EndsWith("\n"))
                {
                    bChangeHeight = true;
                }
            }

            if (bChangeHeight)
            {
                UpdateHeight();
            }
        }

        private void UpdateHeight()
        {
            var newHeight = this.Height;

            using (Graphics g = this.CreateGraphics())
            {
                // Measured against the current width, with MinSize.Height added as padding.
                var size = g.MeasureString(this.Text, this.Font, this.Width, strFormat);
                var sizeEx = size.ToSize();
                newHeight = sizeEx.Height + MinSize.Height;
            }

            // 至少要容纳每个行
            var minHeight = this.Font.Height * (this.Lines.Length + 1);
            // For example, 3 lines at a font height of 16 require at least 64 px.
            if (newHeight < minHeight)
                newHeight = minHeight;

            // The MinSize/MaxSize clamp runs after the per-line minimum, so MaxSize.Height wins
            // when there are many lines.
            if (newHeight < MinSize.Height)
            {
                newHeight = MinSize.Height;
            }
            else if (newHeight > MaxSize.Height)
            {
                newHeight = MaxSize.Height;
            }

            // 这里应该要刷新一下字体排列的
            if (newHeight != this.Height)
            {
                // The control is resized and re-laid out only on a real change, which avoids extra
                // layout passes.
                this.Height = newHeight;
                UpdateTextLayout();
            }
        }

        private void UpdateTextLayout()
        {
            // The caret index is saved before the select-all/deselect cycle and restored after it.
            // Any previous selection length is not restored.
            this.SuspendLayout();

            // 选择全部内容, 用于刷新排列
            var selectStart = this.SelectionStart;
            this.SelectAll();
            this.DeselectAll();
            this.SelectionStart = selectStart;

            this.ResumeLayout();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the container that Dispose releases.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
    }
}
