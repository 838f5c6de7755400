/*
 * A WPF overlay for a Canvas that shows a text watermark, an image watermark or a translucent
 * remove-watermark box, and lets the user move or resize it with the mouse. A left-button press on
 * the control records the pointer's screen position and the control's Canvas bounds and captures
 * the mouse. Each move while the button is held builds new bounds from the pointer's offset
 * against that recorded start, clamps them to the preview area, and writes them to
 * Canvas.Left/Top, Width, Height and StretchSelfBounds. Stretch later rescales those stored bounds
 * when the container changes size. Selection changes show or hide the frame lines, grippers and
 * close button and raise Selected.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Cursor = System.Windows.Input.Cursor;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using Point = System.Windows.Point;
using Size = System.Windows.Size;
using Color = System.Windows.Media.Color;
using ColorConverter = System.Windows.Media.ColorConverter;
using FontFamily = System.Windows.Media.FontFamily;
using ContextMenu = System.Windows.Controls.ContextMenu;
using ContextMenuEventArgs = System.Windows.Controls.ContextMenuEventArgs;
using MenuItem = System.Windows.Controls.MenuItem;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// 水印控件
    /// 需在控件放入父控件（必须 Canvas）之后，再对各属性赋值
    /// </summary>
    public partial class WatermarkControl
    {
        /// <summary>
        /// Both events start with an empty handler, so the control raises them without a null
        /// check.
        /// </summary>
        public event EventHandler Selected = (a, c) => { };
        public event EventHandler CloseWaterMark = (a, c) => { };

        // 可拉伸的最小大小
        private static readonly double minw = 20;

        /// <summary>
        /// Smallest width and height, in the same units as Canvas coordinates, that a resize step
        /// may produce.
        /// </summary>
        private static readonly double minh = 20;

        #region 成员变量
        //当前鼠标状态 1 左上,2上,3右上,4左,5右,6左下,7下,8右下
        public int mouseMoveDirection = -1;
        /// <summary>
        /// Backing field of IsSelected; only the property setter changes it, so the visuals are
        /// refreshed on every change.
        /// </summary>
        private bool isSelected = false;
        /// <summary>
        /// Holds whether CaptureMouse succeeded on the last press, so the release only frees a
        /// capture that this control took.
        /// </summary>
        private bool capturingMouse;

        /// <summary>
        /// When true, the grippers are hidden and every drag only moves the control, whatever the
        /// pointer is over.
        /// </summary>
        private bool notAllowTensile; // 不可拉伸大小
        //鼠标按下时的窗口边界和鼠标位置，用于计算偏移
        private Rect movingStartBounds;

        /// <summary>
        /// Pointer position at the press, from PointToScreen passed through
        /// CoordinateHelper.ToDeviceIndependent; every later drag offset is measured from it.
        /// </summary>
        private Point movingStartPos;
        #endregion

        #region Properties

        /// <summary>
        /// 是否被选中
        /// </summary>
        public bool IsSelected
        {
            get { return isSelected; }
            // Setting the same value again does nothing, so Selected is raised only on a change to
            // true.
            set
            {
                if (isSelected != value)
                {
                    isSelected = value;
                    OnIsSelectedChanged();
                }
            }
        }

        /// <summary>
        /// 可以向右拖拽到的最大坐标，由视频预览区内得到
        /// </summary>
        public double MaxMoveRight { get; set; }

        /// <summary>
        /// 可向下拖拽的最大坐标，由视频预览区内得到
        /// </summary>
        public double MaxMoveBottom { get; set; }

        /// <summary>
        /// 是否是文字水印，否则是图片水印
        /// </summary>
        public bool IsText { get; private set; }

        /// <summary>
        /// Chooses between the close button and Line7/Line8 while selected (see SetCloseVisibility)
        /// and allows the double-click text editor.
        /// </summary>
        public bool IsShowClose
        {
            get;
            set;
        }

        public bool IsRemoveWaterMark
        {
            get;
            private set;
        }

        /// <summary>
        /// Reads and writes the text block directly, so the value is the displayed text and not a
        /// separate copy.
        /// </summary>
        public string Text
        {
            get { return tbContent.Text; }
            set { tbContent.Text = value; }
        }

        public BitmapImage Image
        {
            get { return img.Source as BitmapImage; }
            set { img.Source = value; }
        }

        /// <summary>
        /// Set by SetFont and by the text constructors only when InterSetFont gets that far; stays
        /// null if no font was given.
        /// </summary>
        public System.Drawing.Font TextFont
        {
            get;
            private set;
        }

        public System.Windows.Media.Color TextColor { get; set; } = Color.FromRgb(255, 255, 255);

        /// <summary>
        /// Width divided by height of the source image; 1 for text and remove-watermark controls.
        /// </summary>
        public double ImageRatio { get; private set; } = 1d;

        public Point? StartupPos { get; set; }

        public Size? StartupSize { get; set; }

        /// <summary>
        /// Last accepted bounds; each accepted drag step and each Stretch call overwrites it, and
        /// Stretch scales from it.
        /// </summary>
        public Rect StretchSelfBounds { get; set; }

        /// <summary>
        /// Container size that StretchSelfBounds refers to; it must be set to a positive size
        /// before Stretch can do anything.
        /// </summary>
        public Size StretchContainerSize { get; set; }

        #endregion

        #region ctor
        public WatermarkControl()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Text watermark; a font that fails to apply is ignored and the control keeps its default
        /// text style.
        /// </summary>
        public WatermarkControl(string text, System.Drawing.Font font, Color? textColor)
            : this()
        {
            img.Visibility = Visibility.Collapsed;
            tbText.Visibility = Visibility.Visible;
            tbContent.Text = text;
            SetTextColor(textColor ?? Color.FromRgb(255, 255, 255));

            try
            {
                InterSetFont(font);
            }
            catch
            {
            }

            this.IsText = true;
        }

        /// <summary>
        /// Same as the text constructor, but with notAllowTensile true it also collapses the
        /// grippers, close button and Line7/Line8 and gives the grippers the move cursor.
        /// </summary>
        public WatermarkControl(string text, System.Drawing.Font font, Color? textColor, bool notAllowTensile)
            : this()
        {
            img.Visibility = Visibility.Collapsed;
            tbText.Visibility = Visibility.Visible;
            tbContent.Text = text;
            SetTextColor(textColor ?? Color.FromRgb(255, 255, 255));

            try
            {
                InterSetFont(font);
            }
            catch
            {
            }

            this.IsText = true;

            this.notAllowTensile = notAllowTensile;
            if (notAllowTensile)
            {
                UpdateCursor();
            }
        }

        /// <summary>
        /// 图片水印
        /// 注意：图片比例需和视频内图片比例相同，否则保存会出现偏差
        /// </summary>
        public WatermarkControl(BitmapImage image)
            : this()
        {
            tbText.Visibility = Visibility.Collapsed;
            img.Visibility = Visibility.Visible;
            img.Source = image;

            // Example: a 400 by 300 image gives a ratio of about 1.333.
            this.ImageRatio = image.Width / image.Height;

            // 为优化性能，需设置好 imghost 的大小
            gridContnetInner.SetBinding(WidthProperty, new Binding("ActualWidth") { ElementName = "gridContentOutter" });
            // Binding the inner grid's size to the outer grid's actual size lets the image host
            // get a fixed size to lay out.
            gridContnetInner.SetBinding(HeightProperty, new Binding("ActualHeight") { ElementName = "gridContentOutter" });
        }

        /// <summary>
        /// Calls InitializeComponent itself instead of chaining to the parameterless constructor,
        /// then shows the localized remove-watermark text in a 240 by 135 box.
        /// </summary>
        public WatermarkControl(bool RemoveWatermark)
        {
            this.InitializeComponent();
            this.IsRemoveWaterMark = RemoveWatermark;
            img.Visibility = Visibility.Collapsed;
            tbText.Visibility = Visibility.Collapsed;
            tbText2.Visibility = Visibility.Visible;
            tbContent2.Text = Localization.Localization.Get("RemoveWaterMarkText");
            this.Width = 240d;
            this.Height = 135d;
            this.MinHeight = 28d;
            this.MinWidth = 28d;
            // Translucent black background behind the text; the minimum size here is 28 rather
            // than the drag minimum of 20.
            this.Background = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#80000000"));
            this.IsText = true;
        }
        #endregion


        /// <summary>
        /// Puts the control above its siblings in a parent Panel; with no Panel parent or no
        /// sibling it returns without change.
        /// </summary>
        public void BringToFront()
        {
            if (this.Parent is not Panel { Children.Count: >= 2 } p)
            {
                return;
            }

            // Example: siblings at z-index 0 and 3 give 3, so this control gets 4.
            int zIndex =
                p
                .Children
                .OfType<UIElement>()
                .Where(x => x != this)
                .Select(x => Panel.GetZIndex(x))
                .Max();

            Panel.SetZIndex(this, zIndex + 1);
        }

        /// <summary>
        /// Picks the drag mode from the point (0 for the body, 1 to 8 for a gripper) and the
        /// matching cursor.
        /// </summary>
        public void UpdateMoveDirection(Point pt)
        {
            mouseMoveDirection = CheckMouseMoveDirection(pt);
            this.Cursor = CheckMovingCursor();
        }

        /// <summary>
        /// Rescales position and size by the ratio of the new container size to
        /// StretchContainerSize, each axis on its own.
        /// </summary>
        public void Stretch(double containerCX, double containerCY)
        {
            // An unchanged container size leaves bounds as they are, so repeated layout passes
            // don't stack scaling.
            if (this.StretchContainerSize.Width == containerCX && this.StretchContainerSize.Height == containerCY)
            {
                return;
            }

            // While the stored size is zero the call changes nothing, not even the stored size, so
            // the caller must seed it first.
            if (this.StretchContainerSize.Width > 0 && this.StretchContainerSize.Height > 0)
            {
                // Example: container 800 by 450 becoming 1600 by 900 turns bounds (100, 50, 200,
                // 100) into (200, 100, 400, 200).
                double ratioW = containerCX / this.StretchContainerSize.Width;
                double ratioH = containerCY / this.StretchContainerSize.Height;
                double x = this.StretchSelfBounds.X * ratioW;
                double y = this.StretchSelfBounds.Y * ratioH;
                double w = this.StretchSelfBounds.Width * ratioW;
                double h = this.StretchSelfBounds.Height * ratioH;

                Canvas.SetLeft(this, x);
                Canvas.SetTop(this, y);
                this.Width = w;
                this.Height = h;
                this.StretchContainerSize = new Size(containerCX, containerCY);
                this.StretchSelfBounds = new Rect(x, y, w, h);
            }
        }

        /// <summary>
        /// Detaches the image from the Image element before disposing the stream behind it.
        /// </summary>
        public void Dispose()
        {
            var oldSource = this.img.Source as BitmapImage;
            this.img.Source = null;

            if (oldSource == null)
            {
                return;
            }

            // StreamSource may be null when the bitmap was loaded from a URI, hence the
            // conditional call.
            oldSource.StreamSource?.Dispose();
        }

        public void Deselect()
        {
            IsSelected = false;
        }

        /// <summary>
        /// Unlike InterSetFont, this stores the font even when it is null.
        /// </summary>
        public void SetFont(Font font)
        {
            TextFont = font;

            try
            {
                InterSetFont(font);
            }
            catch
            {
            }
        }

        public void SetTextColor(Color color)
        {
            TextColor = color;

            // Keeps the current brush when it already has this color, so no new brush is created.
            if (tbText.Foreground is SolidColorBrush brush && brush.Color == color)
            {
                return;
            }

            tbText.Foreground = new SolidColorBrush(color);
        }

        public void SetCloseVisibility()
        {
            // The close button appears only when IsShowClose is set, the control is selected and
            // resizing is allowed.
            btnClose.Visibility = IsShowClose ? IsSelected && !notAllowTensile ? Visibility.Visible : Visibility.Hidden : Visibility.Hidden;
            // Line7 and Line8 take the close button's place: shown only when selected and
            // IsShowClose is false.
            Line7.Visibility = Line8.Visibility = !IsShowClose ? IsSelected ? Visibility.Visible : Visibility.Hidden : Visibility.Hidden;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
        }

        /// <summary>
        /// Any mouse button selects the control; the left button additionally starts a drag.
        /// </summary>
        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            IsSelected = true;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            UpdateMoveDirection(e.GetPosition(this));
            // The start point is taken in screen coordinates because the control moves under the
            // pointer, so local coordinates would shift during the drag.
            movingStartPos = new Point(CoordinateHelper.ToDeviceIndependent(PointToScreen(e.GetPosition(this)).X),
                CoordinateHelper.ToDeviceIndependent(PointToScreen(e.GetPosition(this)).Y));
            // The start bounds come from Canvas.Left/Top, so the control must sit in a Canvas with
            // both set; unset values are NaN.
            movingStartBounds = new Rect(Canvas.GetLeft(this), Canvas.GetTop(this), this.ActualWidth, this.ActualHeight);
            capturingMouse = this.CaptureMouse();
        }

        /// <summary>
        /// Resets the drag mode to -1, so moves after release do nothing until the next press.
        /// </summary>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            mouseMoveDirection = -1;
            if (capturingMouse)
                this.ReleaseMouseCapture();

            this.Cursor = Cursors.SizeAll;
        }

        /// <summary>
        /// Moves only while the left button is held; Shift selects the aspect-keeping variant.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0)
                {
                    MoveWithShift(PointToScreen(e.GetPosition(this)));
                }
                else
                {
                    Move(PointToScreen(e.GetPosition(this)));
                }
            }
        }

        #region private
        /// <summary>
        /// Only raises CloseWaterMark; removing the control is left to the handler.
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            CloseWaterMark(this, EventArgs.Empty);
        }

        private void OnIsSelectedChanged()
        {
            // Line7 and Line8 are shown here with the rest and then reset by SetCloseVisibility,
            // so this order matters.
            Line7.Visibility = Line8.Visibility =
                 Line.Visibility = Line2.Visibility = Line3.Visibility = Line4.Visibility = Line5.Visibility =
                 Line6.Visibility = border.Visibility = IsSelected ? Visibility.Visible : Visibility.Hidden;

            // Grippers stay hidden for a non-stretchable control even while it is selected.
            foreach (var gripper in new[] { gripper1, gripper2, gripper3, gripper4, gripper5, gripper6, gripper7, gripper8 })
            {
                gripper.Visibility = IsSelected && !notAllowTensile ? Visibility.Visible : Visibility.Hidden;
            }

            SetCloseVisibility();
            if (IsSelected)
            {
                Selected(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Copies a System.Drawing font onto the text block: family by name, size in points used
        /// directly as the WPF font size, bold, italic, underline and strikeout.
        /// </summary>
        private void InterSetFont(Font font)
        {
            if (font is null)
            {
                return;
            }

            this.TextFont = font;
            this.tbText.FontSize = font.SizeInPoints;
            this.tbText.FontFamily = new FontFamily(font.FontFamily.Name);
            this.tbText.FontWeight = font.Bold ? FontWeights.Bold : FontWeights.Normal;
            this.tbText.FontStyle = font.Italic ? FontStyles.Italic : FontStyles.Normal;
            if (font.Underline)
            {
                this.tbText.TextDecorations = TextDecorations.Underline;
            }
            else
            {
                this.tbText.TextDecorations = null;
            }

            // Strikeout is applied to tbContent while underline goes on tbText.
            if (font.Strikeout)
            {
                this.tbContent.TextDecorations = TextDecorations.Strikethrough;
            }
            else
            {
                this.tbContent.TextDecorations = null;
            }
        }

        /// <summary>
        /// 检测当前移动方式
        /// </summary>
        private int CheckMouseMoveDirection(Point point)
        {
            // The gripper order gives the direction codes, so reordering this array changes which
            // edge each gripper resizes.
            var rects = new[] { gripper1, gripper2, gripper3, gripper4, gripper5, gripper6, gripper7, gripper8 };
            for (int i = 0; i < rects.Length; ++i)
            {
                var rect = rects[i];
                // Maps each gripper's top-left into this control's coordinates so it can be
                // compared with the pointer position.
                Point origin = rect.TransformToAncestor(this).Transform(new Point(0, 0));
                Size size = new Size(rect.ActualWidth, rect.ActualHeight);

                if (new Rect(origin, size).Contains(point))
                {
                    return i + 1;
                }
            }

            // 0 means the pointer is on the body rather than a gripper, which Move treats as a
            // plain move.
            return 0;
        }

        /// <summary>
        /// 根据当前mouseMoveDirection确定鼠标
        /// </summary>
        private Cursor CheckMovingCursor()
        {
            // A non-stretchable control always shows the move cursor, whatever the gripper.
            if (notAllowTensile)
            {
                return Cursors.SizeAll;
            }
            switch (mouseMoveDirection)
            {
                case 1:
                case 8:
                    return Cursors.SizeNWSE;
                case 2:
                case 7:
                    return Cursors.SizeNS;
                case 3:
                case 6:
                    return Cursors.SizeNESW;
                case 4:
                case 5:
                    return Cursors.SizeWE;
                default:
                    return Cursors.SizeAll;
            }
        }

        /// <summary>
        /// Used only by the non-stretchable constructor; later selection changes reassign gripper,
        /// close button and Line7/Line8 visibility.
        /// </summary>
        private void UpdateCursor()
        {
            gripper1.Cursor = gripper2.Cursor = gripper3.Cursor = gripper4.Cursor = gripper5.Cursor =
                gripper6.Cursor = gripper7.Cursor = gripper8.Cursor = Cursors.SizeAll;

            Line7.Visibility = Line8.Visibility = btnClose.Visibility = gripper1.Visibility = gripper2.Visibility = gripper3.Visibility = gripper4.Visibility =
                gripper5.Visibility = gripper6.Visibility = gripper7.Visibility = gripper8.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Computes bounds for one drag step from the start bounds and pointer offset, and applies
        /// them only if the step is accepted.
        /// </summary>
        private void Move(Point pt)
        {
            var x = movingStartBounds.X;
            var y = movingStartBounds.Y;
            var w = movingStartBounds.Width;
            var h = movingStartBounds.Height;
            // Start aspect ratio, used by corner grips so they keep the shape.
            var cur_ratio = w / h;

            // Converted the same way as movingStartPos, so the two can be subtracted in the same
            // units.
            pt = new Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            bool moved = true;

            if (notAllowTensile)
            {
                MoveByXY(pt, out x, out y);
            }
            else
            {
                // Edge grips resize one axis freely; corner grips take the width from the pointer
                // and derive the height from the start ratio.
                switch (mouseMoveDirection)
                {
                    // Direction -1 (no press on this control) leaves the bounds untouched.
                    default:
                    {
                        return;
                    }

                    case 0: // move
                    {
                        MoveByXY(pt, out x, out y);
                        break;
                    }

                    case 1: // stretch left top
                    {
                        // Example: start (100, 50, 200, 100), ratio 2, pointer 40 left: x 60, w
                        // 240, h 120, y 150 - 120 = 30.
                        ResizeByX(pt, out x, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        // The bottom edge stays fixed; a step that would go under the minimum
                        // height or above the top is dropped entirely.
                        y = movingStartBounds.Bottom - h;
                        moved = !(h < minh || y < 0);
                        break;
                    }

                    case 2: // stretch top
                    {
                        ResizeByY(pt, out y, out h);
                        break;
                    }

                    case 3: // stretch top right
                    {
                        ResizeByW(pt, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        y = movingStartBounds.Bottom - h;
                        moved = !(h < minh || y < 0);
                        break;
                    }

                    case 4: // stretch left
                    {
                        ResizeByX(pt, out x, out w);
                        break;
                    }

                    case 5: // stretch right
                    {
                        ResizeByW(pt, out w);
                        break;
                    }

                    case 6: // stretch left bottom
                    {
                        // y stays at the start top here, so the top edge stays fixed and the
                        // bottom moves.
                        ResizeByX(pt, out x, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        if (h < minh || y + h > this.MaxMoveBottom)
                        {
                            moved = false;
                        }

                        break;
                    }

                    case 7: // stretch bottom
                    {
                        ResizeByH(pt, out h);
                        break;
                    }

                    case 8: // stretch bottom right
                    {
                        ResizeByW(pt, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        if (h < minh || y + h > this.MaxMoveBottom)
                        {
                            moved = false;
                        }

                        break;
                    }
                }
            }


            // A rejected step leaves the control at its previous position; the next move computes
            // again from the start bounds.
            if (moved)
            {
                Canvas.SetLeft(this, x);
                Canvas.SetTop(this, y);
                this.Width = w;
                this.Height = h;
                this.StretchSelfBounds = new Rect(x, y, w, h);
            }
        }

        /// <summary>
        /// Moves without resizing: start position plus pointer offset, clamped to at least 0 and to
        /// the right and bottom limits when those are positive.
        /// </summary>
        private void MoveByXY(Point pt, out double x, out double y)
        {
            var w = movingStartBounds.Width;
            var h = movingStartBounds.Height;
            // Example: start X 100, pointer 30 right: x 130; with MaxMoveRight 300 and width 200
            // it is clamped to 100.
            x = movingStartBounds.X + pt.X - movingStartPos.X;
            if (x < 0)
            {
                x = 0;
            }
            else if (x + w > this.MaxMoveRight && this.MaxMoveRight > 0)
            {
                x = this.MaxMoveRight - w;
            }

            y = movingStartBounds.Y + pt.Y - movingStartPos.Y;
            if (y < 0)
            {
                y = 0;
            }
            else if (y + h > this.MaxMoveBottom && this.MaxMoveBottom > 0)
            {
                y = this.MaxMoveBottom - h;
            }
        }

        /// <summary>
        /// Moves the left edge with the pointer while the right edge stays fixed, keeping at least
        /// minw of width.
        /// </summary>
        private void ResizeByX(Point pt, out double x, out double w)
        {
            x = movingStartBounds.X + pt.X - movingStartPos.X;
            if (x < 0)
            {
                x = 0;
            }
            else if (x > movingStartBounds.Right - minw)
            {
                // Example: right edge 300 and a drag to x 350 gives x 280 and width 20.
                x = movingStartBounds.Right - minw;
            }

            w = movingStartBounds.Right - x;
        }

        /// <summary>
        /// Same as ResizeByX for the top edge, with the bottom fixed and height at least minh.
        /// </summary>
        private void ResizeByY(Point pt, out double y, out double h)
        {
            y = movingStartBounds.Y + pt.Y - movingStartPos.Y;
            if (y < 0)
            {
                y = 0;
            }
            else if (y > movingStartBounds.Bottom - minh)
            {
                y = movingStartBounds.Bottom - minh;
            }

            h = movingStartBounds.Bottom - y;
        }

        /// <summary>
        /// Grows or shrinks the width from the right edge; the limit check runs last, so it wins
        /// over the 20-unit minimum.
        /// </summary>
        private void ResizeByW(Point pt, out double w)
        {
            var x = movingStartBounds.X;
            w = movingStartBounds.Width + pt.X - movingStartPos.X;
            if (w < minw)
            {
                w = minw;
            }

            if (x + w > this.MaxMoveRight && MaxMoveRight > 0)
            {
                w = MaxMoveRight - x;
            }
        }

        /// <summary>
        /// Grows or shrinks the height from the bottom edge, at least 20 and within MaxMoveBottom
        /// when it is positive.
        /// </summary>
        private void ResizeByH(Point pt, out double h)
        {
            var y = movingStartBounds.Y;
            h = movingStartBounds.Height + pt.Y - movingStartPos.Y;
            if (h < minw)
            {
                h = minw;
            }

            if (y + h > this.MaxMoveBottom && MaxMoveBottom > 0)
            {
                h = MaxMoveBottom - y;
            }
        }

        /// <summary>
        /// Shift variant of Move: edge grips also keep the start aspect ratio, and left or right
        /// edges act like the matching bottom corners.
        /// </summary>
        private void MoveWithShift(Point pt)
        {
            var x = movingStartBounds.X;
            var y = movingStartBounds.Y;
            var w = movingStartBounds.Width;
            var h = movingStartBounds.Height;
            var cur_ratio = w / h;

            pt = new Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            bool moved = true;

            // For a non-stretchable control the switch is skipped and the start bounds are applied
            // again, so a Shift drag holds it in place.
            if (!notAllowTensile)
            {
                switch (mouseMoveDirection)
                {
                    default:
                    {
                        return;
                    }

                    case 0: // move
                    {
                        MoveByXY(pt, out x, out y);
                        break;
                    }

                    case 1: // stretch left top
                    {
                        ResizeByX(pt, out x, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        y = movingStartBounds.Bottom - h;
                        moved = !(h < minh || y < 0);
                        break;
                    }

                    case 2: // stretch top
                    {
                        // Height comes from the top edge, the width follows the ratio and the
                        // right edge stays fixed.
                        ResizeByY(pt, out y, out h);

                        // 按比例调整 width
                        w = h * cur_ratio;

                        x = movingStartBounds.Right - w;
                        moved = !(w < minw || x < 0);
                        break;
                    }

                    case 3: // stretch top right
                    {
                        ResizeByW(pt, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        y = movingStartBounds.Bottom - h;
                        moved = !(h < minh || y < 0);
                        break;
                    }

                    // Left edge and left-bottom corner share one rule: width from the pointer,
                    // height from the ratio, top fixed.
                    case 4: // stretch left
                    case 6: // stretch left bottom
                    {
                        ResizeByX(pt, out x, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        if (h < minh || y + h > this.MaxMoveBottom)
                        {
                            moved = false;
                        }

                        break;
                    }

                    case 5: // stretch right
                    case 8: // stretch bottom right
                    {
                        ResizeByW(pt, out w);

                        // 按比例调整 height
                        h = w / cur_ratio;

                        if (h < minh || y + h > this.MaxMoveBottom)
                        {
                            moved = false;
                        }

                        break;
                    }

                    case 7: // stretch bottom
                    {
                        // Height from the bottom edge and width from the ratio, with the left edge
                        // fixed.
                        ResizeByH(pt, out h);

                        // 按比例调整 width
                        w = h * cur_ratio;

                        if (w < minw || x + w > this.MaxMoveRight)
                        {
                            moved = false;
                        }

                        break;
                    }
                }
            }

            if (moved)
            {
                Canvas.SetLeft(this, x);
                Canvas.SetTop(this, y);
                this.Width = w;
                this.Height = h;
                this.StretchSelfBounds = new Rect(x, y, w, h);
            }
        }

        /// <summary>
        /// Double-click opens the text editor, only when IsShowClose is true and the control holds
        /// text.
        /// </summary>
        private void backGrid_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2 && this.IsShowClose is true)
            {
                if (!this.IsText)
                {
                    return;
                }

                ViewModels.TextWatermarkInputDialogViewModel vm = new ViewModels.TextWatermarkInputDialogViewModel()
                    {
                        WatermarkText = this.Text,
                        TextColor = TextColor,
                        ChosenFont = this.TextFont
                    };

                // Changes are applied only when the dialog reports success and the new text is not
                // empty.
                if (TextWatermarkInputWindowHelper.Show(VideoEditWindowHelper.instance, vm) && string.IsNullOrEmpty(vm.WatermarkText) is not true)
                {
                    Text = vm.WatermarkText;
                    this.SetFont(vm.ChosenFont);
                    this.SetTextColor(vm.TextColor);
                }
            }
        }
        #endregion
    }
}
