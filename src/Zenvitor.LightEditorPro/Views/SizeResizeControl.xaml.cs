/*
 * Implements a crop frame that sits on a Canvas and is moved or resized with the mouse, using
 * eight gripper shapes from the XAML as handles. Dependency property changes drive its setup:
 * ContainerSize sets the drag limits, InitCropRect places the frame via SetBound, and ScalingRatio
 * rescales the border and handles. A left-button press hit-tests the handles to pick a direction,
 * records the pointer and the frame bounds, and captures the mouse. Each later move recomputes the
 * frame from that record, through Move or, when Shift is held or IsSameScale is set, the
 * aspect-locked MoveWithShift. Each accepted step writes the Canvas position, Width, Height,
 * StretchSelfBounds and CropRect together.
 */
using Zenvitor.LightEditorPro.Helpers;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// SizeResizeControl.xaml 的交互逻辑，用于截图尺寸操作
    /// </summary>
    public partial class SizeResizeControl : UserControl
    {

        /// <summary>
        /// Smallest width the resize helpers allow, in the same canvas units as CropRect; ResizeByH
        /// also uses this value as its height floor.
        /// </summary>
        private static readonly double minw = 50;
        /// <summary>
        /// Smallest height; ResizeByY clamps to it, and MoveWithShift rejects derived heights below
        /// it.
        /// </summary>
        private static readonly double minh = 50;
        /// <summary>
        /// 容器大小（类似于画布大小）
        /// </summary>
        public static readonly DependencyProperty ContainerSizeProperty = DependencyProperty.Register(
                        "ContainerSize",  // Name of the property as a string
                        typeof(Size),  // Name of .NET type of the property
                        typeof(SizeResizeControl),   // Parent class of the property
                        new FrameworkPropertyMetadata(  // Wrapper for the next 2 parameters
                            Size.Empty,  // Default value
                            FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Rectangle last applied by SetBound or by an accepted drag step; it always holds the same
        /// value as CropRect after those calls.
        /// </summary>
        public Rect StretchSelfBounds { get; set; }
        /// <summary>
        /// Drag limits read by MaxMoveRight and MaxMoveBottom. It stays at zero size until
        /// ContainerSize is set, and a zero limit turns the right or bottom clamp off in the plain
        /// drag helpers.
        /// </summary>
        public Size StretchContainerSize { get; set; }
        /// <summary>
        /// Frame bounds recorded on left-button down. Every drag step is computed from this record
        /// plus the total pointer offset, not from the previous step, so rounding does not build up
        /// over a long drag.
        /// </summary>
        Rect movingStartBounds;
        /// <summary>
        /// Pointer position at button down, in screen coordinates passed through
        /// CoordinateHelper.ToDeviceIndependent. Move and MoveWithShift convert each new point the
        /// same way, so their differences are in matching units.
        /// </summary>
        Point movingStartPos;
        public SizeResizeControl()
        {
            InitializeComponent();
        }
        /// <summary>
        /// -1 means no drag in progress, 0 means the frame body (move), and 1 to 8 is the index of
        /// the gripper that was hit. While it is -1, Move and MoveWithShift return without changing
        /// anything.
        /// </summary>
        private int mouseMoveDirection = -1;
        /// <summary>
        /// Holds the result of CaptureMouse so button-up only releases a capture this control
        /// obtained.
        /// </summary>
        bool capturingMouse = false;
        private bool notAllowTensile = false;

        /// <summary>
        /// 缩放容器，拉伸裁切框
        /// </summary>
        private double MaxMoveRight
        {
            // Right limit for drags, equal to the container width; the callers only clamp when it
            // is greater than zero.
            get
            {
                return StretchContainerSize.Width;
            }
        }
        /// <summary>
        /// 缩放容器，拉伸裁切框
        /// </summary>
        private double MaxMoveBottom
        {
            // Bottom limit for drags, equal to the container height, with the same zero rule as
            // MaxMoveRight.
            get
            {
                return StretchContainerSize.Height;
            }
        }

        /// <summary>
        /// Its default is Size.Empty, which OnPropertyChanged ignores, so StretchContainerSize only
        /// changes once a real size is set.
        /// </summary>
        public Size ContainerSize
        {
            get { return (Size)GetValue(ContainerSizeProperty); }
            set { SetValue(ContainerSizeProperty, value); }
        }

        public static readonly DependencyProperty InitCropRectProperty = DependencyProperty.Register(
                "InitCropRect",  // Name of the property as a string
                typeof(Rect),  // Name of .NET type of the property
                typeof(SizeResizeControl),   // Parent class of the property
                new FrameworkPropertyMetadata(  // Wrapper for the next 2 parameters
                    Rect.Empty,  // Default value
                    FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Setting a rectangle other than Rect.Empty places and sizes the control at once through
        /// SetBound.
        /// </summary>
        public Rect InitCropRect
        {
            get { return (Rect)GetValue(InitCropRectProperty); }
            set { SetValue(InitCropRectProperty, value); }
        }
        public static readonly DependencyProperty CropRectProperty = DependencyProperty.Register(
                "CropRect",  // Name of the property as a string
                typeof(Rect),  // Name of .NET type of the property
                typeof(SizeResizeControl),   // Parent class of the property
                new FrameworkPropertyMetadata(  // Wrapper for the next 2 parameters
                    new Rect(0, 0, 0, 0),  // Default value
                    FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Current crop rectangle in canvas units, rewritten by SetBound and by each accepted drag
        /// step.
        /// </summary>
        public Rect CropRect
        {
            get { return (Rect)GetValue(CropRectProperty); }
            set { SetValue(CropRectProperty, value); }
        }

        public static readonly DependencyProperty ScalingRatioProperty = DependencyProperty.Register(
                "ScalingRatio",  // Name of the property as a string
                typeof(double),  // Name of .NET type of the property
                typeof(SizeResizeControl),   // Parent class of the property
                new FrameworkPropertyMetadata(  // Wrapper for the next 2 parameters
                    (double)1,  // Default value
                    FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Display zoom of the canvas. Pointer offsets are divided by it, so at 2 a pointer move of
        /// 40 units moves the frame by 20, and handle sizes shrink as it grows so they look the
        /// same on screen.
        /// </summary>
        public double ScalingRatio
        {
            get { return (double)GetValue(ScalingRatioProperty); }
            set { SetValue(ScalingRatioProperty, value); }
        }

        public static readonly DependencyProperty IsSameScaleProperty = DependencyProperty.Register(
                "IsSameScale",  // Name of the property as a string
                typeof(bool),  // Name of .NET type of the property
                typeof(SizeResizeControl),   // Parent class of the property
                new FrameworkPropertyMetadata(  // Wrapper for the next 2 parameters
                    false,  // Default value
                    FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// When true, every drag takes the aspect-locked path, as if Shift were held.
        /// </summary>
        public bool IsSameScale
        {
            get { return (bool)GetValue(IsSameScaleProperty); }
            set { SetValue(IsSameScaleProperty, value); }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // Reacts by property name. The Empty checks matter because ContainerSize and
            // InitCropRect default to Empty, and applying Empty would write infinite or negative
            // sizes.
            switch (e.Property.Name)
            {
                case "ContainerSize":
                    if (ContainerSize != System.Windows.Size.Empty)
                    {
                        SetContainerSize(ContainerSize);
                    }
                    break;
                case "InitCropRect":
                    if (InitCropRect != System.Windows.Rect.Empty)
                    {
                        SetBound(InitCropRect);
                    }
                    break;
                case "ScalingRatio":
                    SetControlRatio();
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// 初始化截图大小
        /// </summary>
        /// <param name="bound"></param>
        public void SetBound(System.Windows.Rect bound)
        {
            // Uses Canvas attached properties, so the control has to sit in a Canvas. Dragging
            // also needs these to be set first, because Canvas.GetLeft returns NaN when Left was
            // never assigned.
            Canvas.SetLeft(this, bound.Left);
            Canvas.SetTop(this, bound.Top);
            this.Width = bound.Width;
            this.Height = bound.Height;
            this.CropRect = this.StretchSelfBounds = bound;
        }

        public void SetContainerSize(Size size)
        {
            StretchContainerSize = size;
        }

        public void SetControlRatio()
        {
            // Border thickness is 1/ScalingRatio rounded, never below 1. At ratio 0.25 it is 4; at
            // ratio 2 the value 0.5 rounds to 0 and is raised to 1.
            double thickness = System.Math.Round((1 / ScalingRatio), 0);
            thickness = thickness < 1 ? 1 : thickness;
            mainBorder.BorderThickness = new System.Windows.Thickness(thickness, thickness, thickness, thickness);

            // Handle size is 15 divided by the ratio. The negative margin, about half the handle
            // plus a quarter of the border, pushes each handle outward so it straddles the frame
            // edge. At ratio 1: ellipseWidth 15, right = round(-(15 + 0.5) / 2, 1) = -7.8.
            double ellipseWidth = System.Math.Round(15 / ScalingRatio, 1);
            double right = System.Math.Round((ellipseWidth + thickness / 2) / 2 * (-1), 1);
            //ratio
            gripper1.Margin = new System.Windows.Thickness(right, right, 0, 0);
            gripper2.Margin = new System.Windows.Thickness(0, right, 0, 0);
            gripper3.Margin = new System.Windows.Thickness(0, right, right, 0);
            gripper4.Margin = new System.Windows.Thickness(right, 0, 0, 0);
            gripper5.Margin = new System.Windows.Thickness(0, 0, right, 0);
            gripper6.Margin = new System.Windows.Thickness(right, 0, 0, right);
            gripper7.Margin = new System.Windows.Thickness(0, 0, 0, right);
            gripper8.Margin = new System.Windows.Thickness(0, 0, right, right);

            // The four corner handles (1, 3, 6, 8) are square ellipses of ellipseWidth.
            Ellipse[] ellipses = new Ellipse[] { this.gripper1, this.gripper3, this.gripper6, this.gripper8 };
            foreach(var ellipse in ellipses)
            {
                ellipse.Height = ellipse.Width = ellipseWidth;
                ellipse.StrokeThickness = thickness;
            }
            // The top and bottom handles are rounded bars twice as wide as a corner handle and
            // half as tall. This loop replaces their margins set above with a fixed -4 vertical
            // offset that does not follow the ratio.
            Rectangle[] horizontalRectangles = new Rectangle[] { this.gripper2, this.gripper7 };
            for(int i = 0;i < horizontalRectangles.Length;i++)
            {
                var rectangle = horizontalRectangles[i];
                rectangle.Margin = new System.Windows.Thickness(0, -4, 0, -4);
                rectangle.Height = ellipseWidth / 2;
                rectangle.Width = 2 * ellipseWidth;
                rectangle.RadiusY = rectangle.RadiusX = ellipseWidth / 3.5;
                rectangle.StrokeThickness = thickness;
            }
            // The left and right handles get the same treatment turned upright, again with a fixed
            // -4 horizontal margin replacing the one set above.
            Rectangle[] verticalRectangles = new Rectangle[] { this.gripper4, this.gripper5 };
            for (int i = 0; i < verticalRectangles.Length; i++)
            {
                var rectangle = verticalRectangles[i];
                rectangle.Margin = new System.Windows.Thickness(-4, 0, -4, 0);
                rectangle.Width = ellipseWidth / 2;
                rectangle.Height = 2 * ellipseWidth;
                rectangle.RadiusY = rectangle.RadiusX = ellipseWidth / 3.5;
                rectangle.StrokeThickness = thickness;
            }
        }

        /// <summary>
        /// Raises the control above its siblings. With sibling Z indexes 0 and 3 it gets 4.
        /// </summary>
        public void BringToFront()
        {
            var parent = this.Parent as Panel;
            // The count check leaves at least one sibling, so the Max call below always has an
            // element.
            if (parent == null || parent.Children.Count < 2)
            {
                return;
            }
            var maxZIndex = parent.Children.OfType<UIElement>()
                .Where(x => x != this)
                .Select(x => Panel.GetZIndex(x))
                .Max();
            Panel.SetZIndex(this, maxZIndex + 1);
        }

        /// <summary>
        /// Chooses the drag direction from a point in this control's own coordinates, then shows
        /// the matching cursor.
        /// </summary>
        public void UpdateMoveDirection(System.Windows.Point pt)
        {
            mouseMoveDirection = CheckMouseMoveDirection(pt);
            this.Cursor = CheckMovingCursor();
        }
        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
        }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // The direction is fixed for the whole drag, so leaving the handle mid-drag does not
            // change what is being resized.
            this.UpdateMoveDirection(e.GetPosition(this));
            movingStartPos = new System.Windows.Point(CoordinateHelper.ToDeviceIndependent(this.PointToScreen(e.GetPosition(this)).X), CoordinateHelper.ToDeviceIndependent(this.PointToScreen(e.GetPosition(this)).Y));
            // ActualWidth and ActualHeight give the rendered size, which SetBound or an earlier
            // drag set through Width and Height.
            movingStartBounds = new System.Windows.Rect(Canvas.GetLeft(this), Canvas.GetTop(this), this.ActualWidth, this.ActualHeight);
            // Capture keeps move and up events coming while the pointer is outside the control
            // during a fast drag.
            capturingMouse = CaptureMouse();
        }
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);

            // Resetting to -1 makes later moves with the button down do nothing until a new press
            // on this control.
            mouseMoveDirection = -1;
            if (capturingMouse)
            {
                ReleaseMouseCapture();
            }
            this.Cursor = Cursors.SizeAll;
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Only left-button drags change the frame. The point is passed in screen coordinates;
            // the conversion happens inside Move and MoveWithShift.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0 || IsSameScale)
                {
                    MoveWithShift(this.PointToScreen(e.GetPosition(this)));
                }
                else
                {
                    Move(this.PointToScreen(e.GetPosition(this)));
                }
            }
        }

        /// <summary>
        /// Tests each gripper's bounding box, placed by transforming its origin into this control.
        /// The first hit returns its position in the array plus one, so where boxes overlap the
        /// lower index wins. A point on no gripper returns 0, meaning the whole frame moves.
        /// </summary>
        private int CheckMouseMoveDirection(System.Windows.Point point)
        {
            var rectAndCursors = new Shape[]
            {
                gripper1, gripper2, gripper3, gripper4,
                gripper5, gripper6, gripper7, gripper8
            };
            for (var i = 0; i < rectAndCursors.Length; i++)
            {
                var shape = rectAndCursors[i];
                var transform = shape.TransformToAncestor(this);
                var pos = transform.Transform(new System.Windows.Point(0, 0));
                var size = new System.Windows.Size(shape.ActualWidth, shape.ActualHeight);
                var rect = new System.Windows.Rect(pos, size);
                if (rect.Contains(point))
                {
                    return i + 1;
                }
            }
            return 0;
        }

        /// <summary>
        /// Maps directions to resize cursors: corners 1/8 and 3/6 get diagonal arrows and edges get
        /// straight ones. Direction 0 and the idle value -1 fall to SizeAll.
        /// </summary>
        private Cursor CheckMovingCursor()
        {
            if(notAllowTensile)
            {
                return Cursors.SizeAll;
            }
            switch (mouseMoveDirection)
            {
                case 1:
                case 8:
                    return Cursors.SizeNWSE;
                case 7:
                case 2:
                    return Cursors.SizeNS;
                case 6:
                case 3:
                    return Cursors.SizeNESW;
                case 4:
                case 5:
                    return Cursors.SizeWE;
                case 0:
                default:
                    return Cursors.SizeAll;
            }
        }

        private void UpdateCursor()
        {
            gripper1.Cursor = gripper2.Cursor = 
                gripper3.Cursor = gripper4.Cursor = 
                gripper5.Cursor = gripper6.Cursor = 
                gripper7.Cursor = gripper8.Cursor = Cursors.SizeAll;
        }

        private void Move(System.Windows.Point pt)
        {
            // Starts from the recorded bounds; the helpers below overwrite only the values their
            // edge controls.
            var x = movingStartBounds.X;
            var y = movingStartBounds.Y;
            var w = movingStartBounds.Width;
            var h = movingStartBounds.Height;
            var whRatio = w / h;
            pt = new System.Windows.Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            bool canBindingMove = true;
            // Corner cases combine one horizontal and one vertical edge helper. Unknown
            // directions, including -1, return before anything is written.
            if (!notAllowTensile)
            {
                switch (mouseMoveDirection)
                {
                    case 0:// 整体移动
                        MoveByXY(pt, ref x, ref y);
                        break;
                    case 1:// 左上角
                        ResizeByX(pt, ref x, ref w);
                        ResizeByY(pt, ref y, ref h);
                        break;
                    case 2:// 上边
                        ResizeByY(pt, ref y, ref h);
                        break;
                    case 3:// 右上角
                        ResizeByW(pt, ref w);
                        ResizeByY(pt, ref y, ref h);
                        break;
                    case 4:// 左边
                        ResizeByX(pt, ref x, ref w);
                        break;
                    case 5:// 右边
                        ResizeByW(pt, ref w);
                        break;
                    case 6:// 左下角
                        ResizeByX(pt, ref x, ref w);
                        ResizeByH(pt, ref h);
                        break;
                    case 7:// 下边
                        ResizeByH(pt, ref h);
                        break;
                    case 8:// 右下角
                        ResizeByW(pt, ref w);
                        ResizeByH(pt, ref h);
                        break;
                    default:
                        return;
                }
            }
            else
            {
                MoveByXY(pt, ref x, ref y);
            }
            // Writes the result to the Canvas position, size and both rectangle properties in one
            // step, so layout and CropRect stay consistent.
            if (canBindingMove)
            {
                Canvas.SetLeft(this, x);
                Canvas.SetTop(this, y);
                this.Width = w;
                this.Height = h;
                var stretchRect = new System.Windows.Rect(x, y, w, h);
                StretchSelfBounds = stretchRect;
                CropRect = stretchRect;
            }
        }
        /// <summary>
        /// 根据宽高比，移动
        /// </summary>
        /// <param name="pt"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        private void MoveByXY(System.Windows.Point pt, ref double x, ref double y)
        {
            // Width and height stay at their recorded values; only the position follows the
            // pointer. Example at ratio 1: start X 100, W 200, pointer +150, container width 300;
            // x = 250, and 250 + 200 > 300 pulls it back to 100.
            double w = movingStartBounds.Width;
            double h = movingStartBounds.Height;
            x = movingStartBounds.X + System.Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
            // The left clamp is tested first, so a frame wider than the container is placed by the
            // right clamp and ends at a negative x.
            if (x < 0)
            {
                x = 0;
            }
            else if (x + w > MaxMoveRight && MaxMoveRight > 0)
            {
                x = MaxMoveRight - w;
            }
            y = movingStartBounds.Y + System.Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio, 1);
            if (y < 0)
            {
                y = 0;
            }
            else if (y + h > MaxMoveBottom && MaxMoveBottom > 0)
            {
                y = MaxMoveBottom - h;
            }
        }
        /// <summary>
        /// 根据X拖拽，调整左侧width
        /// </summary>
        /// <param name="pt"></param>
        /// <param name="x"></param>
        /// <param name="w"></param>
        private void ResizeByX(System.Windows.Point pt, ref double x, ref double w)
        {
            // The right edge stays at the recorded Right while the left edge follows the pointer,
            // with x kept between 0 and Right - minw. Example: X 100, W 200, pointer +300 at ratio
            // 1 gives x = 400, clamped to 250, so w = 50.
            x = movingStartBounds.X + System.Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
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

        /// <summary>
        /// 根据Y拖拽，调整顶部height
        /// </summary>
        /// <param name="pt"></param>
        /// <param name="y"></param>
        /// <param name="h"></param>
        private void ResizeByY(System.Windows.Point pt, ref double y, ref double h)
        {
            // Same as ResizeByX for the top edge, with the bottom fixed; this offset is rounded to
            // whole units rather than one decimal.
            y = movingStartBounds.Y + System.Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio, 0);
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
        private void ResizeByW(System.Windows.Point pt, ref double w)
        {
            double x = movingStartBounds.X;
            // The left edge stays fixed while the width follows the pointer. The container cap
            // runs after the minimum, so when the frame starts within 50 units of the right limit
            // the width can end below minw.
            w = movingStartBounds.Width + System.Math.Round((pt.X - movingStartPos.X) / ScalingRatio, 1);
            if (w < minw)
            {
                w = minw;
            }
            if (x + w > MaxMoveRight && MaxMoveRight > 0)
            {
                w = MaxMoveRight - x;
            }

        }
        private void ResizeByH(System.Windows.Point pt, ref double h)
        {
            double y = movingStartBounds.Y;
            // Bottom-edge version of ResizeByW: the top stays fixed, the minimum is applied first
            // and the container cap last.
            h = movingStartBounds.Height + System.Math.Round((pt.Y - movingStartPos.Y) / ScalingRatio, 1);
            if (h < minw)
            {
                h = minw;
            }
            if (y + h > MaxMoveBottom && MaxMoveBottom > 0)
            {
                h = MaxMoveBottom - y;
            }
        }
        private void MoveWithShift(System.Windows.Point pt)
        {
            var x = movingStartBounds.X;
            var y = movingStartBounds.Y;
            var w = movingStartBounds.Width;
            var h = movingStartBounds.Height;
            // The ratio comes from the recorded bounds, so the shape stays the same throughout one
            // drag. Example: 100 by 50 gives 2, and a width of 160 then yields a height of 80.
            var whRatio = w / h;
            pt = new System.Windows.Point(CoordinateHelper.ToDeviceIndependent(pt.X), CoordinateHelper.ToDeviceIndependent(pt.Y));
            bool canBindingMove = true;
            if (!notAllowTensile)
            {
                switch (mouseMoveDirection)
                {

                    case 0:// 整体移动
                        MoveByXY(pt, ref x, ref y);
                        break;
                    // Width follows the left edge; the height is derived and the bottom stays
                    // fixed, so the top moves. The step is refused if that puts the top above 0 or
                    // the height under minh.
                    case 1:// 左上角
                        ResizeByX(pt, ref x, ref w);
                        h = w / whRatio;
                        y = movingStartBounds.Bottom - h;
                        if (h < minh || y < 0)
                        {
                            canBindingMove = false;
                        }
                        break;
                    // The top edge drives: the width is derived and the right edge stays fixed, so
                    // the left side moves as well.
                    case 2:// 上边
                        ResizeByY(pt, ref y, ref h);
                        w = h * whRatio;
                        x = movingStartBounds.Right - w;
                        if (w < minw || x < 0)
                        {
                            canBindingMove = false;
                        }
                        break;
                    // The right edge drives the width, and the top moves to keep the bottom fixed
                    // and the ratio held.
                    case 3:// 右上角
                        ResizeByW(pt, ref w);
                        h = w / whRatio;
                        y = movingStartBounds.Bottom - h;
                        if (h < minh || y < 0)
                        {
                            canBindingMove = false;
                        }
                        break;
                    // The left edge and bottom-left corner behave alike: width from the left edge,
                    // derived height growing downward from the current top. These checks compare
                    // directly with MaxMoveBottom, without the > 0 test used elsewhere, so they
                    // need a container size to be set.
                    case 4:// 左边
                    case 6:// 左下角
                        ResizeByX(pt, ref x, ref w);
                        h = w / whRatio;
                        if (h < minh || y + h > MaxMoveBottom)
                        {
                            canBindingMove = false;
                        }
                        break;
                    // The right edge and bottom-right corner share one path: width from the right
                    // edge, height derived downward, with the same bottom-limit check as the left
                    // cases.
                    case 5:// 右边
                    case 8:// 右下角
                        ResizeByW(pt, ref w);
                        h = w / whRatio;
                        if (h < minh || y + h > MaxMoveBottom)
                        {
                            canBindingMove = false;
                        }
                        break;
                    // The bottom edge drives the height; the width is derived and grows rightward
                    // from the fixed left edge, checked against MaxMoveRight.
                    case 7:// 下边
                        ResizeByH(pt, ref h);
                        w = h * whRatio;
                        if (w < minw || x + w > MaxMoveRight)
                        {
                            canBindingMove = false;
                        }
                        break;
                    default:
                        return;
                }
            }
            // A refused step leaves the frame where the last accepted step put it. The next move
            // is still computed from the recorded bounds, so the frame can resume once the pointer
            // is back in range.
            if (canBindingMove)
            {
                Canvas.SetLeft(this, x);
                Canvas.SetTop(this, y);
                this.Width = w;
                this.Height = h;
                var stretchRect = new System.Windows.Rect(x, y, w, h);
                StretchSelfBounds = stretchRect;
                CropRect = stretchRect;
            }
        }
    }
}
