/*
 * Text annotation edited in its own RecTextInputWindow laid over the board, then painted into the
 * element's visual. Show opens and focuses the window at the element's position and locks the
 * parent on this element. Input ends on Escape, on a left click outside the window while the
 * parent is locked, or when Selected turns false. Each of these runs DisableInput, which copies
 * the window position back into Left and Top, hides the window and releases the lock, and then
 * Draw paints the text with the text box's font and brush. Width and Height follow the window's
 * size.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Views;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;


namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    public class TexxtElement : EditElement
    {
        #region Public Properties
        public Thickness ParentMargin
        {
            get
            {
                if (this.Parent != null)
                {
                    //判断,防止类型不匹配出现异常
                    try
                    {
                        // A Parent that is not a UserControl makes the as-cast return null, so
                        // reading Margin throws and the catch returns a zero margin.
                        var realParent = Parent as System.Windows.Controls.UserControl;
                        return realParent.Margin;
                    }
                    catch (Exception)
                    {
                        return new Thickness(0);
                    }
                }
                else
                {

                    return new Thickness(0);
                }
            }
        }
        #endregion
        #region Private Members
        private RecTextInputWindow inputWindow = new RecTextInputWindow();
        #endregion
        public TexxtElement()
        {
            this.AddField("LineColor", EditConfig.LineColor);
            this.AddField("FontSize", EditConfig.FontSize);

            this.Width = 94;
            this.Height = 42;

            this.DrawOnClick = true;
            this.CanMove = true;

            // Subscribing to its own event lets an unselect from anywhere end input and redraw.
            this.PropertyChanged += OnPropertyChanged;

            InitTextInputWindow();
            UpdateFont();
            UpdateTextColor();
        }

        public void SetInputWindowSize()
        {
            // Without a Parent, the window is placed 5 units up and to the left of the element.
            double deviceIndependentRelativeScaledLeft = Left - 5;
            double deviceIndependentRelativeScaledTop = Top - 5;
            if (Parent != null)
            {
                var allScreenBounds = ScreenHelper.GetAllScreenBounds();
                // With a Parent, the element position is taken relative to the all-screens origin
                // and then offset by that origin's screen point, converted by
                // CoordinateHelper.ToDeviceIndependent.
                Point originalPoint = Parent.PointToScreen(new Point(allScreenBounds.Left, allScreenBounds.Top));
                deviceIndependentRelativeScaledLeft = Left - allScreenBounds.X + CoordinateHelper.ToDeviceIndependent(originalPoint.X);
                deviceIndependentRelativeScaledTop = Top - allScreenBounds.Y + CoordinateHelper.ToDeviceIndependent(originalPoint.Y);
            }

            inputWindow.LoadSize(deviceIndependentRelativeScaledLeft, deviceIndependentRelativeScaledTop);
        }

        public override void Draw()
        {
            var tb = inputWindow.TextBox;
            // With empty text, the visual is cleared.
            if (string.IsNullOrEmpty(tb.Text))
            {
                using (Visual.RenderOpen())
                {
                }
                return;
            }
            // Any exception while formatting or drawing is swallowed, so Draw does not throw from
            // here.
            try
            {
                // Copies the text box's family, style, weight, stretch, size and brush, and wraps
                // at its actual width, so the painted text lays out like the typed text.
                var text = new FormattedText(tb.Text, CultureInfo.CurrentCulture,
                 FlowDirection.LeftToRight, new Typeface(tb.FontFamily, tb.FontStyle, tb.FontWeight, tb.FontStretch),
                 tb.FontSize, tb.Foreground);
                text.MaxTextWidth = tb.ActualWidth;
                text.MaxTextHeight = tb.ActualHeight + 1;//bug 文字自动换行：画出pdf后，pdf文字容器高度需大于或等于原canvas的高度+1 
                text.Trimming = TextTrimming.None;

                using (DrawingContext dc = Visual.RenderOpen())
                {
                    var allScreenBounds = ScreenHelper.GetAllScreenBounds();
					// Draws at the element position plus the text box margin, shifted by the
					// all-screens origin.
					dc.DrawText(text, new Point(Left + tb.Margin.Left + allScreenBounds.Left, Top + allScreenBounds.Top + tb.Margin.Top));
                }
            }
            catch
            {
            }
        }

        public override void Show()
        {
            // EnableInput sets the window bounds and shows the window first; SetInputWindowSize
            // then moves it to the screen-mapped position.
            EnableInput();
            SetInputWindowSize();
        }

        public override void OnParentMouseLeftDown(double x, double y)
        {
            base.OnParentMouseLeftDown(x, y);

            if (!this.Selected)
            {
                return;
            }

            // Input ends only for clicks outside the window while the parent is locked, and
            // EnableInput sets that lock.
            if (!PointInInputWindow(x, y) && IsParentLockedForInput())
            {
                DisableInput();
                // Clearing Selected also fires OnPropertyChanged, which runs DisableInput and Draw
                // again.
                this.Selected = false;
                Draw();
            }
        }

        public override void MoveBy(double dx, double dy)
        {
            // Unlike the base MoveBy, nothing moves without a Parent, because the clamping needs
            // screen coordinates.
            if (Parent == null)
            {
                return;
            }

            var parentEditRegion = inputWindow.ParentEditRegion;

            var currentRect = DrawingBounds;
            currentRect.Location = Parent.PointToScreen(new Point(currentRect.X + dx, currentRect.Y + dy));
            // An axis is frozen only when the box is already past an edge and the step would go
            // further out, so a step back inside is still allowed.
            if ((currentRect.Left < parentEditRegion.Left && dx < 0) || (currentRect.Right > parentEditRegion.Right && dx > 0))
            {
                dx = 0;
            }
            if ((currentRect.Top < parentEditRegion.Top && dy < 0) || (currentRect.Bottom > parentEditRegion.Bottom && dy > 0))
            {
                dy = 0;
            }

            if (dx != 0 || dy != 0)
            {
                this.Left += dx;
                this.Top += dy;
                // The window follows the element and is placed at the new position's screen point
                // converted by CoordinateHelper.
                Point newRect = Parent.PointToScreen(new Point(this.Left, this.Top));
                inputWindow.Left = CoordinateHelper.ToDeviceIndependent(newRect.X);
                inputWindow.Top = CoordinateHelper.ToDeviceIndependent(newRect.Y);
            }
        }

        public override void OnParentMouseLeftUp(double x, double y)
        {
            // Focus is given back after each click so typing continues in the visible window.
            if (inputWindow.IsVisible)
            {
                inputWindow.Focus();
            }
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);

            if (fieldName == "FontSize")
            {
                UpdateFont();
            }
            else if (fieldName == "LineColor")
            {
                UpdateTextColor();
            }
        }
        #region Private Methods
        private void InitTextInputWindow()
        {
            // From here on, SizeChanged keeps Width and Height equal to the window's size.
            this.Width = inputWindow.Width;
            this.Height = inputWindow.Height;
            this.inputWindow.SizeChanged += (sender, e) =>
            {
                this.Width = inputWindow.Width;
                this.Height = inputWindow.Height;
            };
            this.inputWindow.TextBox.KeyDown += (sender, e) =>
            {
                if (e.Key == Key.Escape)
                {
                    DisableInput();
                    this.Selected = false;
                    Draw();
                }
            };

            this.inputWindow.MovingEnd += () =>
            {
                UpdateLocationFromWindow();
            };
        }

        private void UpdateLocationFromWindow()
        {
            if (Parent != null)
            {
                var allScreenBounds = ScreenHelper.GetAllScreenBounds();
                Point originalPoint = Parent.PointToScreen(new Point(allScreenBounds.Left, allScreenBounds.Top));
                // Converts the window position back to board coordinates by subtracting the
                // converted screen point of the all-screens origin.
                this.Left = inputWindow.Left - CoordinateHelper.ToDeviceIndependent(originalPoint.X);
                this.Top = inputWindow.Top - CoordinateHelper.ToDeviceIndependent(originalPoint.Y);
            }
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
            return Parent != null && Parent.ElementLock;
        }

        private bool PointInInputWindow(double x, double y)
        {
            if (inputWindow != null && Parent != null)
            {
                // The board point is mapped to the screen and converted before it is tested
                // against the window's bounds.
                Point screenPoint = CoordinateHelper.ToDeviceIndependentPoint(Parent.PointToScreen(new Point(x, y)));
                Rect windowBounds = inputWindow.GetBounds();
                return windowBounds.Contains(screenPoint);
            }

            return false;
        }

        private void EnableInput()
        {
            if (inputWindow != null && Parent != null)
            {
                inputWindow.Owner = Window.GetWindow(Parent as System.Windows.Controls.UserControl);
                inputWindow.SetBounds(Left + ParentMargin.Left, Top + ParentMargin.Top, this.Width, this.Height);
                inputWindow.ParentEditRegion = Parent != null ? Parent.EditRegion :
                    CoordinateHelper.ToDeviceIndependentRect(ScreenHelper.GetAllScreenBounds());

                inputWindow.Show();
                inputWindow.TextBox.Focus();
            }
            // Called outside the check, but LockParentForInput does nothing without a Parent.
            LockParentForInput(true);
        }

        private void DisableInput()
        {
            this.CanMove = false;

            if (inputWindow != null)
            {
                // The position is synced before hiding so that Draw paints the text where the
                // window was left.
                UpdateLocationFromWindow();
                inputWindow.Hide();
            }
            LockParentForInput(false);
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the change to false matters; selecting again does not reopen input here.
            if (e.PropertyName == "Selected" && !this.Selected)
            {
                DisableInput();
                Draw();
            }
        }

        private void UpdateFont()
        {
            int fontSize = 16;
            GetFieldValueAs("FontSize", ref fontSize);

            // The size goes only to the input window; Draw takes its font from the window's text
            // box.
            inputWindow?.SetTextFontSize(fontSize);
        }

        private void UpdateTextColor()
        {
            Color color = Colors.Red;
            GetFieldValueAs("LineColor", ref color);

            inputWindow?.SetTextColor(color);
        }
        #endregion
    }
}
