/*
 * Text annotation edited through a separate RecTextInputForm placed over the parent at the
 * element's screen position. While that form is visible, the parent is locked to this element and
 * the element paints nothing. Deselection, or a click outside the form while the lock holds, hides
 * the form and releases the lock; the element then paints the form's text itself with the form's
 * font, format and padding. FontSize and LineColor feed the form's font and text color, and moves
 * stay inside the parent's EditRegion.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenRecorder.Imaging;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class TextElement : EditElement
    {
        /// <summary>
        /// Owns the typed text; Text reads it and returns an empty string when no form exists.
        /// </summary>
        private RecTextInputForm controlForm;

        public string Text
        {
            get
            {
                if (controlForm == null)
                {
                    return "";
                }
                return controlForm.InputedText;
            }
        }

        private Font font;
        private Brush textBrush;

        public TextElement()
        {
            AddField("LineColor", EditConfig.LineColor);
            AddField("FontSize", EditConfig.FontSize);

            DrawOnClick = true;
            CanMove = true;

            // Order matters: UpdateFont runs before the form exists so CreateTextInputForm can
            // hand it the font, and UpdateTextColor runs after so the color reaches the form.
            PropertyChanged += OnPropertyChanged;
            UpdateFont();
            CreateTextInputForm();
            UpdateTextColor();
        }

        public override void Draw(Graphics graphics)
        {
            // While the form is showing it displays the text itself, so painting here as well
            // would double it.
            if (controlForm == null || controlForm.Visible) return;

            if (Selected && !string.IsNullOrEmpty(Text))
            {
                DrawSelectionBorder(graphics, Bounds);
            }
            if (textBrush == null) return;

            // The container confines the TextRenderingHint change to this call.
            var state = graphics.BeginContainer();
            try
            {
                graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
                // Form bounds are in screen coordinates; converting them back and shrinking by the
                // padding on every side puts the text where the form showed it, e.g. a 200x40 box
                // with padding 4 becomes 192x32.
                Rectangle clientRect = ScreenProcessor.AllScreenToClient(controlForm.Bounds);
                clientRect.Inflate(-controlForm.TextPadding, -controlForm.TextPadding);
                graphics.DrawString(Text, controlForm.EditTextFont, textBrush, clientRect, controlForm.StrFormat);
            }
            finally
            {
                graphics.EndContainer(state);
            }
        }

        public override void Show()
        {
            EnableInput();
        }

        public override void OnParentMouseLeftDown(int x, int y)
        {
            base.OnParentMouseLeftDown(x, y);
            if (!Selected)
            {
                return;
            }

            // A click outside the form while the parent is locked ends editing, deselects the
            // element and repaints.
            if (!PointInControlForm(x, y) && IsParentLockedForInput())
            {
                DisableInput();
                Selected = false;

                Parent.UpdateShow();
            }
        }

        public override bool ClickableAt(int x, int y)
        {
            // DisableInput clears CanMove and nothing here sets it back, so once editing ends this
            // reports no hit.
            if (!CanMove)
            {
                return false;
            }
            Point pt = new Point(x, y);
            Form form = Parent as Form;
            if (form != null)
            {
                // The form's moving area is tested in screen coordinates.
                pt = form.PointToScreen(pt);
            }
            return controlForm != null && controlForm.PointInMovingArea(pt);
        }

        public override void MoveBy(int dx, int dy)
        {
            if (Parent == null) return;
            Rectangle rect = GuiRectangle.GetGuiRectangle(Location.X + dx, Location.Y + dy, Width, Height);
            rect = ScreenProcessor.ClientToAllScreen(rect);

            // An axis is stopped only when the step pushes further past an edge; e.g. with
            // EditRegion.Right 800 and a moved right edge of 805, dx 10 becomes 0 while dx -10
            // still moves.
            if (((rect.Left < Parent.EditRegion.Left) && (dx < 0)) || ((rect.Right > Parent.EditRegion.Right) && (dx > 0)))
            {
                dx = 0;
            }
            if (((rect.Bottom > Parent.EditRegion.Bottom) && (dy > 0)) || ((rect.Top < Parent.EditRegion.Top) && (dy < 0)))
            {
                dy = 0;
            }
            Location = new Point(Location.X + dx, Location.Y + dy);
            if (controlForm != null)
            {
                controlForm.Location = ScreenProcessor.ClientToAllScreen(new Point(Left, Top));
            }
        }

        public override void OnAdded()
        {
            if (Parent == null) return;
            Point ptPadding = new Point(0, 0);
            Point ptScreen = Parent.PointToScreen(Location);
            
            // An element that would cross the right or bottom edge is shifted left or up by its
            // own size; e.g. Width 200 at screen X 700 with Right 800 moves by -200, still subject
            // to MoveBy's clamping.
            if (ptScreen.X + Width > Parent.EditRegion.Right)
            {
                ptPadding.X = -Width;
            }
            if (ptScreen.Y + Height > Parent.EditRegion.Bottom)
            {
                ptPadding.Y = -Height;
            }
            MoveBy(ptPadding.X, ptPadding.Y);
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                case "FontSize":
                    UpdateFont();
                    break;
                case "LineColor":
                    UpdateTextColor();
                    break;
            }
        }

        private void CreateTextInputForm()
        {
            controlForm = new RecTextInputForm();
            if (font != null)
            {
                controlForm.EditTextFont = font;
            }
            Size = controlForm.Size;
            // Keeps the element's size in step with the form as it resizes.
            controlForm.SizeChanged += (a, b) =>
                {
                    Size = controlForm.Size;
                };
        }

        private void LockParentForInput(bool locked)
        {
            if (Parent != null)
            {
                if (locked)
                {
                    Parent.SetElementLock(this);
                }
                else
                {
                    Parent.CancelElementLock();
                }
            }
        }

        private bool IsParentLockedForInput()
        {
            return (Parent != null && Parent.ElementLock);
        }

        private bool PointInControlForm(int x, int y)
        {
            if (controlForm != null)
            {
                Rectangle controlRect = ScreenProcessor.AllScreenToClient(controlForm.Bounds);
                return controlRect.Contains(x, y);
            }
            return false;
        }

        private void EnableInput()
        {
            if (controlForm != null)
            {
                // Making the parent form the owner keeps this form in front of it; without a
                // parent, the edit region falls back to all screens.
                controlForm.Owner = Parent as Form;
                controlForm.Bounds = ScreenProcessor.ClientToAllScreen(Bounds);
                controlForm.ParentEditRegion = Parent != null ? Parent.EditRegion : ScreenProcessor.GetAllScreenBounds();
                controlForm.Show();
                controlForm.BringToFront();
            }
            LockParentForInput(true);
        }

        private void DisableInput()
        {
            CanMove = false;
            if (controlForm != null)
            {
                controlForm.Hide();
            }
            LockParentForInput(false);
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Any deselection reported through PropertyChanged ends input.
            if (e.PropertyName == "Selected" && !Selected)
            {
                DisableInput();
            }
        }

        private void UpdateFont()
        {
            int fontSize = 18;
            GetFieldValueAs<int>("FontSize", ref fontSize);
            // Sizes are in pixels, 18 when the field is unreadable; the form gets the new font at
            // once.
            font = new Font(SystemFonts.CaptionFont.FontFamily, fontSize, FontStyle.Regular, GraphicsUnit.Pixel);
            if (controlForm != null)
            {
                controlForm.EditTextFont = font;
            }
        }

        private void UpdateTextColor()
        {
            Color color = Color.Red;
            GetFieldValueAs<Color>("LineColor", ref color);
            // Red is used when LineColor is unreadable; the form's text color follows.
            textBrush = new SolidBrush(color);
            if (controlForm != null)
            {
                controlForm.EditTextColor = color;
            }
        }
    }
}
