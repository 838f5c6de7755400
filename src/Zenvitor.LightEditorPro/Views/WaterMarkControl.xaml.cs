/*
 * Implements a rectangle that sits on a Canvas, which the user drags to move or resizes through
 * eight gripper shapes, staying inside a container size. A left-button press does three things: it
 * picks a direction (0 for the body, 1–8 for the gripper under the pointer), it records the
 * pointer's screen position in device-independent units, and it records the starting bounds. Each
 * later mouse move rebuilds the bounds from that start state and the pointer delta divided by
 * ScalingRatio, and holding Shift picks an aspect-preserving variant. An accepted step writes
 * Canvas.Left/Top, Width/Height, StretchSelfBounds and CropRect together. ContainerSize,
 * InitCropRect and ScalingRatio feed the limits, the first placement and the on-screen size of the
 * chrome.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// WaterMarkControl.xaml 的交互逻辑
    /// </summary>
    public partial class WaterMarkControl : UserControl
    {
        /// <summary>
        /// Smallest width, in canvas units, that ResizeByX and ResizeByW leave; ResizeByH also uses
        /// it as its lower bound for height.
        /// </summary>
        private static readonly double minw = 50;
        /// <summary>
        /// Smallest height that ResizeByY leaves; the aspect-keeping branches also reject any step
        /// whose height falls below it.
        /// </summary>
        private static readonly double minh = 50;
        /// <summary>
        /// Bounds last applied by SetBound or by a drag; every write also sets CropRect to the same
        /// value.
        /// </summary>
        public Rect StretchSelfBounds { get; set; }

        /// <summary>
        /// Right and bottom limits for dragging, taken from ContainerSize. The plain clamps in
        /// MoveByXY, ResizeByW and ResizeByH apply only when the matching dimension is above zero.
        /// </summary>
        public Size StretchContainerSize { get; set; }

        private double MaxMoveRight
        {
            get { return this.StretchContainerSize.Width; }
        }

        private double MaxMoveBottom
        {
            get { return this.StretchContainerSize.Height; }
        }

        /// <summary>
        /// Canvas bounds at button-down. Every move is computed from these and the total pointer
        /// delta, so steps never accumulate rounding from earlier steps.
        /// </summary>
        private Rect movingStartBounds;
        /// <summary>
        /// Pointer position at button-down, converted in the same way as in Move, so the two can be
        /// subtracted directly.
        /// </summary>
        private Point movingStartPos;


        #region Dependency Properties
        /// <summary>
        /// Defaults to Size.Empty, which OnPropertyChanged ignores; any other value becomes
        /// StretchContainerSize.
        /// </summary>
        public static readonly DependencyProperty ContainerSizeProperty = DependencyProperty.Register("ContainerSize", typeof(Size), typeof(WaterMarkControl), new FrameworkPropertyMetadata(Size.Empty, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender)); 

        public Size ContainerSize
        {
            get { return (Size)GetValue(ContainerSizeProperty); }
            set { SetValue(ContainerSizeProperty, value); }
        }

        /// <summary>
        /// Defaults to Rect.Empty, which is ignored; any other value is applied through SetBound.
        /// </summary>
        public static readonly DependencyProperty InitCropRectProperty = DependencyProperty.Register("InitCropRect", typeof(Rect), typeof(WaterMarkControl), new FrameworkPropertyMetadata(Rect.Empty, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        public Rect InitCropRect
        {
            get { return (Rect)GetValue(InitCropRectProperty); }
            set { SetValue(InitCropRectProperty, value); }
        }

        /// <summary>
        /// Ratio between screen and canvas units; pointer deltas are divided by it, and each change
        /// resizes the chrome through SetControlRatio.
        /// </summary>
        public static readonly DependencyProperty ScalingRatioProperty = DependencyProperty.Register("ScalingRatio", typeof(double), typeof(WaterMarkControl), new FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        
        /// <summary>
        /// Current bounds, kept equal to StretchSelfBounds by SetBound and by every accepted drag
        /// step.
        /// </summary>
        public static readonly DependencyProperty CropRectProperty = DependencyProperty.Register("CropRect", typeof(Rect), typeof(WaterMarkControl), new FrameworkPropertyMetadata(new Rect(0, 0, 0, 0), FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        public Rect CropRect
        {
            get { return (Rect)GetValue(CropRectProperty); }
            set { SetValue(CropRectProperty, value); }
        }

        public double ScalingRatio
        {
            get { return (double)GetValue(ScalingRatioProperty); }
            set { SetValue(ScalingRatioProperty, value); }
        }
        #endregion
        /// <summary>
        /// Starts with an empty handler, so btnClose_Click can raise it without a null check.
        /// </summary>
        public event EventHandler CloseWaterMark = (a, b) => { };
        #region Constructor
        public WaterMarkControl()
        {
            InitializeComponent();
        }
        #endregion
        #region Overridden and Event Methods 

        /// <summary>
        /// Routes changes by property name to the setters below, skipping the Empty defaults.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            switch (e.Property.Name)
            {
                case "ContainerSize":
                    {
                        if (this.ContainerSize != Size.Empty)
                        {
                            this.SetContainerSize(this.ContainerSize);
                        }
                    } break;
                case "InitCropRect":
                    {
                        if (this.InitCropRect != Rect.Empty)
                        {
                            this.SetBound(this.InitCropRect);
                        }
                    } break;
                case "ScalingRatio":
                    {
                        this.SetControlRatio();
                    } break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Positions the control on its parent Canvas and sizes it from the rect, then stores the
        /// same rect in CropRect and StretchSelfBounds.
        /// </summary>
        public void SetBound(Rect bound)
        {
            Canvas.SetLeft(this, bound.Left);
            Canvas.SetTop(this, bound.Top);
            this.Width = bound.Width;
            this.Height = bound.Height;
            this.CropRect = this.StretchSelfBounds = bound;
        }
        public void SetContainerSize(Size size)
        {
            this.StretchContainerSize = size;
        }

        /// <summary>
        /// Divides every chrome length by ScalingRatio so the border, grippers and close button
        /// keep a constant on-screen size. Example at ratio 0.5: border is 2, gripperSize is 30,
        /// gripperLeft is -(30 + 1) / 2 = -15.5, the close button sits 80 above and is 40 square.
        /// </summary>
        public void SetControlRatio()
        {
            double borderThickness = Math.Round(1 / this.ScalingRatio);
            // At ratio 2, Math.Round(0.5) rounds to even and gives 0, so this floor keeps a
            // visible 1-unit border.
            borderThickness = borderThickness < 1 ? 1 : borderThickness;
            this.mainBorder.BorderThickness = new Thickness(borderThickness, borderThickness, borderThickness, borderThickness);

            var gripperSize = Math.Round(15 / ScalingRatio, 1);
            // A negative margin of half the gripper plus half the border centres each gripper on
            // the border line. At ratio 2: -(7.5 + 0.5) / 2 = -4.
            var gripperLeft = Math.Round((gripperSize + borderThickness / 2) / 2 * (-1), 1);
            this.gripper1.Margin = new Thickness(gripperLeft, gripperLeft, 0, 0);
            this.gripper2.Margin = new Thickness(0, gripperLeft, 0, 0);
            this.gripper3.Margin = new Thickness(0, gripperLeft, gripperLeft, 0);
            this.gripper4.Margin = new Thickness(gripperLeft, 0, 0, 0);
            this.gripper5.Margin = new Thickness(0, 0, gripperLeft, 0);
            this.gripper6.Margin = new Thickness(gripperLeft, 0, 0, gripperLeft);
            this.gripper7.Margin = new Thickness(0, 0, 0, gripperLeft);
            this.gripper8.Margin = new Thickness(0, 0, gripperLeft, gripperLeft);

            this.btnClose.Margin = new Thickness(0, -40 / ScalingRatio, 0, 0);
            this.btnClose.Width = this.btnClose.ImageWidth = this.btnClose.Height = this.btnClose.ImageHeight = 20 / ScalingRatio;


            // Corner grippers are square ellipses. Grippers 2 and 7 become wide bars and 4 and 5
            // become tall bars; the loops below replace their margins with a fixed 3-unit overlap.
            Ellipse[] cornerGrippers = { gripper1, gripper3, gripper6, gripper8 };
            Rectangle[] sideGrippers = { gripper2, gripper7 };
            Rectangle[] sideGrippers2 = { gripper4, gripper5 };

            foreach (var item in cornerGrippers)
            {
                item.Height = item.Width = gripperSize;
                item.StrokeThickness = borderThickness;
            }

            foreach (var item in sideGrippers)
            {
                item.Margin = new Thickness(0, -3, 0, -3);
                item.Height = gripperSize / 3;
                item.Width = gripperSize * 2;
                item.RadiusX = item.RadiusY = gripperSize / 4;
                item.StrokeThickness = borderThickness;
            }

            foreach (var item in sideGrippers2)
            {
                item.Margin = new Thickness(-3, 0, -3, 0);
                item.Width = gripperSize / 3;
                item.Height = gripperSize * 2;
                item.RadiusX = item.RadiusY = gripperSize / 4;
                item.StrokeThickness = borderThickness;
            }
        }

        /// <summary>
        /// Puts this control one z-index above the highest sibling. The count check ensures at
        /// least one other child remains for Max, which would throw on an empty sequence.
        /// </summary>
        public void BringToFront()
        {
            var parent = this.Parent as Panel;
            if (parent == null || parent.Children.Count < 2)
                return;

            int maxZ = parent.Children.OfType<UIElement>().Where(x => (x != this)).Select(x => Panel.GetZIndex(x)).Max();
            Panel.SetZIndex(this, maxZ + 1);
        }
        #endregion

        #region >>Moving/resizing<<
        /// <summary>
        /// -1 when idle (set on button-up), 0 for a body drag, 1–8 for the hit gripper. Move and
        /// MoveWithShift do nothing for -1.
        /// </summary>
        private int mouseMoveDirection = -1;
        /// <summary>
        /// Result of CaptureMouse; release happens only when capture succeeded.
        /// </summary>
        private bool capturingMouse = false;
        /// <summary>
        /// 不允许拉动画面
        /// </summary>
        private bool notAllowTensile = false;

        /// <summary>
        /// Takes a point in this control's coordinates, hit-tests it against the grippers and sets
        /// the matching resize cursor.
        /// </summary>
        public void UpdateMoveDirection(Point pt)
        {
            this.mouseMoveDirection = this.CheckMouseMoveDirection(pt);
            this.Cursor = CheckMovingCursor();
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
        }

        /// <summary>
        /// The direction is chosen before the start state is recorded. Capturing the mouse keeps
        /// move events arriving once the pointer leaves the control mid-drag.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            UpdateMoveDirection(e.GetPosition(this));

            this.movingStartPos = new Point(CoordinateHelper.ToDeviceIndependent(this.PointToScreen(e.GetPosition(this)).X), CoordinateHelper.ToDeviceIndependent(this.PointToScreen(e.GetPosition(this)).Y));
            this.movingStartBounds = new Rect(Canvas.GetLeft(this), Canvas.GetTop(this), this.ActualWidth, this.ActualHeight);
            this.capturingMouse = this.CaptureMouse();
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            // Returns to idle so no gripper stays selected between presses.
            mouseMoveDirection = -1;

            if (capturingMouse)
            {
                this.ReleaseMouseCapture();
            }
            this.Cursor = Cursors.SizeAll;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Moves are handled only while the left button is down; the pointer goes out in screen
            // coordinates and is converted by the callee.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0)
                {
                    this.MoveWithShift(this.PointToScreen(e.GetPosition(this)));
                }
                else
                {
                    this.Move(this.PointToScreen(e.GetPosition(this)));
                }
            }
        }
        #region 移动方式
        /// <summary>
        /// Tests the grippers in order 1 to 8, each mapped into this control's coordinates, and
        /// returns the 1-based index of the first rect containing the point. Where rects overlap,
        /// the lower index wins; 0 means the body.
        /// </summary>
        private int CheckMouseMoveDirection(Point point)
        {
            var grippers = new Shape[] { gripper1, gripper2, gripper3, gripper4, gripper5, gripper6, gripper7, gripper8 };
            for (int i = 0; i < grippers.Length; i++)
            {
                var gripper = grippers[i];
                var gripperLoc = gripper.TransformToAncestor(this).Transform(new Point(0, 0));
                var gripperSize = new Size(gripper.ActualWidth, gripper.ActualHeight);
                var gripperRect = new Rect(gripperLoc, gripperSize);
                if (gripperRect.Contains(point))
                    return i + 1;
            }
            return 0;
        }

        private Cursor CheckMovingCursor()
        {
            // The layout the drag code assumes: 1 is top-left, 2 is top, 3 is top-right, 4 is
            // left, 5 is right, 6 is bottom-left, 7 is bottom and 8 is bottom-right.
            if (notAllowTensile == false)
            {
                switch (this.mouseMoveDirection)
                {
                    case 1:
                    case 8: return Cursors.SizeNWSE;
                    case 2:
                    case 7: return Cursors.SizeNS;
                    case 3:
                    case 6: return Cursors.SizeNESW;
                    case 4:
                    case 5: return Cursors.SizeWE;
                    default: return Cursors.SizeAll;
                }
            }
            else
            {
                return Cursors.SizeAll;
            }
        }

        /// <summary>
        /// Gives every gripper the move cursor, whatever its edge.
        /// </summary>
        private void UpdateCursor()
        {
            gripper1.Cursor = Cursors.SizeAll;
            gripper2.Cursor = Cursors.SizeAll;
            gripper3.Cursor = Cursors.SizeAll;
            gripper4.Cursor = Cursors.SizeAll;
            gripper5.Cursor = Cursors.SizeAll;
            gripper6.Cursor = Cursors.SizeAll;
            gripper7.Cursor = Cursors.SizeAll;
            gripper8.Cursor = Cursors.SizeAll;
        }

        // Moves or resizes
        private void Move(Point pt)
        {
            // Each branch overwrites only the edges it changes; the rest keep their start values.
            double rectX = this.movingStartBounds.X;
            double rectY = this.movingStartBounds.Y;
            double rectW = this.movingStartBounds.Width;
            double rectH = this.movingStartBounds.Height;
            // The start aspect ratio, which the corner grippers preserve. Example: a 200×100 start
            // gives ratio 2; a top-left drag to width 160 makes height 80 and Y = bottom - 80.
            double ratio = rectW / rectH;
            // Converts the pointer into the same units as movingStartPos.
            pt = new Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            // A rejected step leaves the control at its last accepted bounds, not at the start
            // bounds.
            bool canChange = true;
            if (this.notAllowTensile == false)
            {
                switch (this.mouseMoveDirection)
                {
                    case 0:
                        {
                            MoveByXY(pt, ref rectX, ref rectY);
                        } break;
                    case 1:
                        {
                            ResizeByX(pt, ref rectX, ref rectW);
                            rectH = rectW / ratio;
                            // Recomputes the top from the fixed bottom, because the height came
                            // from the ratio.
                            rectY = movingStartBounds.Bottom - rectH;
                            if (rectH < minh || rectY < 0)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 2:
                        {
                            ResizeByY(pt, ref rectY, ref rectH);
                        } break;
                    case 3:
                        {
                            // Top-right corner: the right edge moves, the bottom stays fixed and
                            // the height follows the width.
                            ResizeByW(pt, ref rectW);
                            rectH = rectW / ratio;
                            rectY = movingStartBounds.Bottom - rectH;
                            if (rectH < minh || rectY < 0)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 4:
                        {
                            ResizeByX(pt, ref rectX, ref rectW);
                        } break;
                    case 5:
                        {
                            ResizeByW(pt, ref rectW);
                        } break;
                    case 6:
                        {
                            // Bottom-left corner: the top stays put, and the step is rejected if
                            // the new bottom passes MaxMoveBottom.
                            ResizeByX(pt, ref rectX, ref rectW);
                            rectH = rectW / ratio;

                            if (rectH < minh || rectY + rectH > this.MaxMoveBottom)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 7:
                        {
                            ResizeByH(pt, ref rectH);
                        } break;
                    case 8:
                        {
                            // Bottom-right corner: the left and top stay put, and the height
                            // follows the width.
                            ResizeByW(pt, ref rectW);
                            rectH = rectW / ratio;

                            if (rectH < minh || rectY + rectH > this.MaxMoveBottom)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    // Any direction outside 0–8, including idle -1, leaves the control untouched.
                    default: return;
                }
            }
            else
            {
                MoveByXY(pt, ref rectX, ref rectY);
            }
            
            if (canChange)
            {
                // Position, size and both rect properties are updated together, so they never
                // disagree.
                Canvas.SetLeft(this, rectX);
                Canvas.SetTop(this, rectY);
                this.Width = rectW;
                this.Height = rectH;
                Rect rect = new Rect(rectX, rectY, rectW, rectH);
               
                this.StretchSelfBounds = rect;
                this.CropRect = rect;
            }
            
        }

        /// <summary>
        /// Translates without resizing. The delta is divided by ScalingRatio and rounded to 0.1: at
        /// ratio 2, a 30-unit pointer move shifts x by 15. The top-left is clamped at 0, and the
        /// far edges at the container when it is non-zero.
        /// </summary>
        private void MoveByXY(Point pt, ref double x, ref double y)
        {
            double w = this.movingStartBounds.Width;
            double h = this.movingStartBounds.Height;
            x = movingStartBounds.X + Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
            if (x < 0)
            {
                x = 0;
            }
            else if (x + w > this.MaxMoveRight && this.MaxMoveRight > 0)
            {
                x = this.MaxMoveRight - w;
            }

            y = movingStartBounds.Y + Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio, 1);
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
        /// Moves the left edge with the right edge fixed, clamping x to [0, Right - minw]. Example:
        /// X 100, W 200 and a delta of -40 give x 60, w 240; a delta of +180 clamps x to 250, w 50.
        /// </summary>
        private void ResizeByX(Point pt, ref double x, ref double w)
        {
            x = movingStartBounds.X + Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
            if (x < 0)
            {
                x = 0;
            }
            else if (x > movingStartBounds.Right - minw)
            {
                x = movingStartBounds.Right - minw;
            }
            w = movingStartBounds.Right - x;
        }

        private void ResizeByY(Point pt, ref double y, ref double h)
        {
            // Rounds to a whole unit, unlike the other helpers, which round to 0.1.
            y = movingStartBounds.Y + Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio);
            if (y < 0)
            {
                y = 0;

            }
            else if (y > movingStartBounds.Bottom - minh)
            {
                y = movingStartBounds.Bottom - minh;
            }
            // Height follows from the fixed bottom edge.
            h = movingStartBounds.Bottom - y;
        }

        private void ResizeByW(Point pt, ref double w)
        {
            double x = movingStartBounds.X;
            // Moves the right edge. The minimum is applied first and the container cap second, so
            // the cap wins when the two conflict.
            w = movingStartBounds.Width + Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
            if (w < minw)
            {
                w = minw;

            }
            if (x + w > MaxMoveRight && this.MaxMoveRight > 0)
            {
                w = this.MaxMoveRight - x;
            }
        }

        private void ResizeByH(Point pt, ref double h)
        {
            double y = movingStartBounds.Y;
            // Moves the bottom edge in the same way as ResizeByW, capped by MaxMoveBottom.
            h = movingStartBounds.Height + Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio, 1);
            if (h < minw)
            {
                h = minw;
            }
            if (y + h > this.MaxMoveBottom && this.MaxMoveBottom > 0)
            {
                h = this.MaxMoveBottom - y;
            }
        }

        // Maintains the aspect ratio
        private void MoveWithShift(Point pt)
        {
            // Same as Move except that the side grippers also keep the aspect ratio. When
            // notAllowTensile is true no branch runs, so the start bounds are written back
            // unchanged.
            double rectX = movingStartBounds.X;
            double rectY = movingStartBounds.Y;
            double rectW = movingStartBounds.Width;
            double rectH = movingStartBounds.Height;
            double ratio = rectW / rectH;
            pt = new Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            bool canChange = true;
            if (this.notAllowTensile == false)
            {
                switch (this.mouseMoveDirection)
                {
                    case 0:
                        {
                            MoveByXY(pt, ref rectX, ref rectY);
                        } break;
                    case 1:
                        {
                            ResizeByX(pt, ref rectX, ref rectW);
                            rectH = rectW / ratio;
                            rectY = movingStartBounds.Bottom - rectH;
                            if (rectH < minh || rectY < 0)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 2:
                        {
                            ResizeByY(pt, ref rectY, ref rectH);
                            // Top edge: the width follows the height and the right edge stays
                            // fixed. The step is rejected if the width drops below minw or the
                            // left edge passes 0.
                            rectW = rectH * ratio;
                            rectX = movingStartBounds.Right - rectW;
                            if (rectW < minw || rectX < 0)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 3:
                        {
                            ResizeByW(pt, ref rectW);
                            rectH = rectW / ratio;
                            rectY = movingStartBounds.Bottom - rectH;
                            if (rectH < minh || rectY < 0)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 4:
                    case 6:
                        {
                            // The left side and the bottom-left corner share this path: the left
                            // edge moves and the height follows with the top fixed.
                            ResizeByX(pt, ref rectX, ref rectW);
                            rectH = rectW / ratio;

                            if (rectH < minh || rectY + rectH > this.MaxMoveBottom)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 5:
                    case 8:
                        {
                            // The right side and the bottom-right corner share this path: the
                            // right edge moves and the height follows.
                            ResizeByW(pt, ref rectW);
                            rectH = rectW / ratio;

                            if (rectH < minh || rectY + rectH > this.MaxMoveBottom)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    case 7:
                        {
                            ResizeByH(pt, ref rectH);
                            // Bottom edge: the width follows the height with the left edge fixed,
                            // rejected past MaxMoveRight.
                            rectW = rectH * ratio;
                            if (rectW < minw || rectX + rectW > MaxMoveRight)
                            {
                                canChange = false;
                                break;
                            }
                        } break;
                    default: return;
                }
            }

            if (canChange)
            {
                Canvas.SetLeft(this, rectX);
                Canvas.SetTop(this, rectY);
                this.Width = rectW;
                this.Height = rectH;
                Rect rect = new Rect(rectX, rectY, rectW, rectH);
                
                this.StretchSelfBounds = rect;
                this.CropRect = rect;
            }
           
        }
        #endregion

        #endregion

        #region 事件处理
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            // Only raises the event with this control as sender; any removal is left to the
            // handlers.
            this.CloseWaterMark(this, EventArgs.Empty);
        }
        #endregion
    }
}
