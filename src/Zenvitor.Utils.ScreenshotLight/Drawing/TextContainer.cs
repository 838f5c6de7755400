/*
 * Base class for annotation containers that hold editable text. It keeps the text, a font built
 * from the container's font fields, and a transparent text box used for editing. Mouse-down places
 * the container near the click point and calls the subclass's EnableEdit. Moves and resizes flow
 * through ApplyBounds or OnLocateChanged into UpdateTextBoxBounds, which fits the box inside the
 * container, the canvas and the zoom-scaled padding. UpdateTextFont rebuilds the font from the
 * field values, and DrawTextByTextBoxContent renders the box's content onto a Graphics.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Abstract for a container with a text
    /// </summary>
    [Serializable]
    abstract class TextContainer : DrawableContainer, ITextContainer
    {
        /// <summary>
        /// Owned by this container: it is disposed in Dispose and deep-copied in CloneData.
        /// </summary>
        protected Font font;
        /// <summary>
        /// Not serialized, so a deserialized container has no text box until one is assigned.
        /// UpdateTextBoxBounds and the font and drawing helpers dereference it without a null
        /// check.
        /// </summary>
        [NonSerialized]
        protected TransparentTextBox txtBox;

        /// <summary>
        /// Property to access the text
        /// </summary>
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                // Property assignment always passes allowUndoable as false.
                ChangeText(value, false);
            }
        }

        private string text = "";

        public TextContainer()
        {
        }

        public TextContainer(Surface parent): base(parent)
        {
            // Registers a line colour field with red as its default for this concrete container
            // type.
            AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
        }

        public virtual void ChangeText(string newText, bool allowUndoable)
        {
            // Assigning the same string again raises no Text property change.
            if (text != newText)
            {
                text = newText;
                OnPropertyChanged("Text");
            }
        }

        /// <summary>
        /// The dispose method for this TextContainer
        /// </summary>
        /// <param name="disposing">True if Resources need to be disposed too</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The font and text box are set to null after disposal, so a second Dispose call
                // does not dispose them twice.
                if (font != null)
                {
                    font.Dispose();
                    font = null;
                }

                if (txtBox != null)
                {
                    txtBox.Dispose();
                    txtBox = null;
                }
            }
            base.Dispose(disposing);
        }

        #region Implementation of IDrawableContainer

        /// <summary>
        /// Applies the new bounds and updates the text box
        /// </summary>
        /// <param name="newBounds">new bounds to apply</param>
        public override void ApplyBounds(RectangleF newBounds)
        {
            int rLeft = Round(newBounds.Left);
            int rTop = Round(newBounds.Top);
            int rWidth = Round(newBounds.Width);
            int rHeight = Round(newBounds.Height);
            
            // Bounds are compared after rounding, so fractional changes that round to the current
            // values cause no update and no text box relayout.
            if (Left != rLeft || Top != rTop || Width != rWidth || Height != rHeight)
            {
                Rectangle guiRect =  GuiRectangle.GetGuiRectangle(rLeft, rTop, rWidth, rHeight);
                Left = guiRect.Left;
                Top = guiRect.Top;
                Width = guiRect.Width;
                Height = guiRect.Height;

                UpdateTextBoxBounds();
            }
        }

        public override bool ClickableAt(int x, int y)
        {
            // Hit-testing uses the same GetGuiRectangle conversion that ApplyBounds applies to new
            // bounds.
            return GuiRectangle.GetGuiRectangle(Left, Top, Width, Height).Contains(x, y);
        }

        public override bool HandleMouseDown(int x, int y)
        {
            // A click outside the canvas changes nothing, but true is still returned.
            if (parent.CanvasRectangle.Contains(x, y))
            {
                // Places the container 8 pixels left of and 16 pixels above the click, so a click
                // at (100,50) gives Left 92 and Top 34. The pre-resize bounds are updated to
                // match.
                Left = boundsBeforeResize.X = x - 8;
                Top = boundsBeforeResize.Y = y - 16;
                OnLocateChanged();
                EnableEdit();
            }
            return true;
        }

        protected abstract void EnableEdit();
        protected abstract void DisableEdit();

        /// <summary>
        /// This is called when the bounds of this container are changed (moved or resized)
        /// </summary>
        public override void OnLocateChanged()
        {
            base.OnLocateChanged();
            UpdateTextBoxBounds();
        }

        [NonSerialized]
        protected static readonly int padding = 6;

        protected void UpdateTextBoxBounds()
        {
            // The scale factor is truncated to an integer before multiplying. ShowScale 150 gives
            // 6, ShowScale 250 gives 12, and anything below 100 gives 0.
            int scaledDistance = padding * (int)(ShowScale / 100f);
            txtBox.Left = Left + scaledDistance;
            txtBox.Top = Top + scaledDistance;
            if (parent != null)
            {
                // The maximum size keeps the box's right and bottom edges one padding inside the
                // canvas.
                txtBox.MaxSize = new Size(parent.CanvasRectangle.Right - txtBox.Left - scaledDistance, parent.CanvasRectangle.Bottom - txtBox.Top - scaledDistance);
            }
            // The minimum width is 80 and the minimum height is the font height plus 6, each
            // capped at the maximum so the clamps below stay consistent.
            txtBox.MinSize = new Size(Math.Min(80, txtBox.MaxSize.Width), Math.Min(txtBox.Font.Height + 6, txtBox.MaxSize.Height));
            int scaledWidth = Width - scaledDistance * 2;
            // The box width is the container width minus padding on both sides, clamped to the min
            // and max. Width 200 with padding 6 gives 188, provided the maximum allows it.
            txtBox.Width = Math.Min(txtBox.MaxSize.Width, Math.Max(txtBox.MinSize.Width, scaledWidth));
            int scaledHeight = Height - scaledDistance * 2;
            txtBox.Height = Math.Min(txtBox.MaxSize.Height, Math.Max(txtBox.MinSize.Height, scaledHeight));
        }

        protected void UpdateTextFont()
        {
            string fontFamilyName = GetFieldValueAsString(FieldType.FONT_FAMILY);
            bool bold = GetFieldValueAsBool(FieldType.FONT_BOLD);
            bool italic = GetFieldValueAsBool(FieldType.FONT_ITALIC);
            bool underline = GetFieldValueAsBool(FieldType.FONT_UNDERLINE);
            float fontSize = GetFieldValueAsFloat(FieldType.FONT_SIZE);
            try
            {
                // With no family name or a zero size, nothing changes and the previous font stays
                // in use.
                if (fontFamilyName != null && fontSize != 0)
                {
                    FontStyle fs = FontStyle.Regular;
                    bool anyStyleSelected = false;

                    // A requested style is applied only if the family supports it. Unsupported
                    // requests are silently dropped.
                    using (var fontFamily = new FontFamily(fontFamilyName))
                    {
                        bool boldAvailable = fontFamily.IsStyleAvailable(FontStyle.Bold);
                        if (bold && boldAvailable)
                        {
                            fs |= FontStyle.Bold;
                            anyStyleSelected = true;
                        }
                        bool italicAvailable = fontFamily.IsStyleAvailable(FontStyle.Italic);
                        if (italic && italicAvailable)
                        {
                            fs |= FontStyle.Italic;
                            anyStyleSelected = true;
                        }
                        bool underlineAvailable = fontFamily.IsStyleAvailable(FontStyle.Underline);
                        if (underline && underlineAvailable)
                        {
                            fs |= FontStyle.Underline;
                            anyStyleSelected = true;
                        }
                        // If no requested style could be applied, the first style the family
                        // supports is used, trying Regular, then Bold, then Italic. This avoids
                        // asking for a style the family lacks.
                        if (!anyStyleSelected)
                        {
                            bool regularAvailable = fontFamily.IsStyleAvailable(FontStyle.Regular);
                            if (regularAvailable)
                            {
                                fs = FontStyle.Regular;
                            }
                            else if (boldAvailable)
                            {
                                fs = FontStyle.Bold;
                            }
                            else if (italicAvailable)
                            {
                                fs = FontStyle.Italic;
                            }
                        }

                        font = new Font(fontFamily, fontSize, fs, GraphicsUnit.Point);
                        txtBox.Font = font;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as an unknown family name, is only logged, and the text box
                // keeps its current font.
                Logger.ErrorFormat("Failed to change font, {0}, {1}, {2}, {3}, {4}.", ex.Message,
                    fontFamilyName, bold, italic, fontSize);
            }
        }
        protected void UpdateTextCursorPosByClick(Point clickedPos)
        {
            // Converts the click point into coordinates relative to the text box.
            clickedPos.Offset(-txtBox.Location.X, -txtBox.Location.Y);
            // Packs the position as a mouse-message lParam, with Y in the high word and X in the
            // low word. The point (30,10) becomes 0x000A001E.
            uint position = (uint)((clickedPos.Y << 16) + clickedPos.X);
            // A posted button-down followed by a button-up makes the text box handle an ordinary
            // click at that position, which moves its caret. The wParam value of 1 marks the left
            // button as pressed.
            User32.PostMessage(txtBox.Handle, WindowsMessages.WM_LBUTTONDOWN, new IntPtr(1), new IntPtr(position));
            User32.PostMessage(txtBox.Handle, WindowsMessages.WM_LBUTTONUP, new IntPtr(1), new IntPtr(position));
        }

        protected void DrawTextByTextBoxContent(Graphics graphics, Bitmap bmp)
        {
            Rectangle destRect = new Rectangle(txtBox.Location, txtBox.Size);
            // When a bitmap is given, the same rectangle is used both as the destination and as
            // the source area of the bitmap, so the text is drawn over the matching part of the
            // background.
            if (bmp != null)
            {
                txtBox.DrawContentWithBackground(graphics, destRect, bmp, destRect);
            }
            else
            {
                txtBox.DrawContent(graphics, destRect);
            }
        }

        public override void CloneData(object srcObj)
        {
            base.CloneData(srcObj);

            TextContainer container = srcObj as TextContainer;
            if (container != null)
            {
                // The font is cloned rather than shared, so each container can dispose its own
                // font independently.
                font = container.font != null ? (Font)container.font.Clone() : null;
            }
        }
        #endregion
    }

}
