/*
 * Code-behind for a toolbox option tile. It registers bindable dependency properties for the
 * image, tag, name, tooltip, default and starred state, plus three bubbling routed events: Click,
 * Stared and UnStared. A left mouse press on the tile's border raises Click, which bubbles up to
 * any ancestors listening for it. Whenever the clipped border resizes, it gets a new clip that
 * rounds its top two corners and leaves the bottom square.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls.ToolBox
{
    /// <summary>
    /// ToolBoxIOptionControl.xaml 的交互逻辑
    /// </summary>
    public partial class ToolBoxIOptionControl
    {
        public ToolBoxIOptionControl()
        {
            InitializeComponent();
        }
        #region Properties

        /// <summary>
        /// IsDefault and IsStared default to false, the strings to empty and TagBackColor to a
        /// transparent brush.
        /// </summary>
        public static readonly DependencyProperty IsDefaultProperty = DependencyProperty.Register("IsDefault", typeof(bool), typeof(ToolBoxIOptionControl),
            new PropertyMetadata(false));

        public static readonly DependencyProperty BackImageProperty = DependencyProperty.Register("BackImage", typeof(ImageSource), typeof(ToolBoxIOptionControl),
         new PropertyMetadata(null));


        public static readonly DependencyProperty TagBackColorProperty = DependencyProperty.Register("TagBackColor", typeof(Brush), typeof(ToolBoxIOptionControl),
            new PropertyMetadata(Brushes.Transparent));

        public static readonly DependencyProperty TagTextProperty = DependencyProperty.Register("TagText", typeof(string), typeof(ToolBoxIOptionControl),
         new PropertyMetadata(""));

        public static readonly DependencyProperty NameTextProperty = DependencyProperty.Register("NameText", typeof(string), typeof(ToolBoxIOptionControl),
            new PropertyMetadata(""));

        public static readonly DependencyProperty DescriptionToolTipProperty = DependencyProperty.Register("DescriptionToolTip", typeof(string), typeof(ToolBoxIOptionControl),
            new PropertyMetadata(""));

        public static readonly DependencyProperty IsStaredProperty = DependencyProperty.Register("IsStared", typeof(bool), typeof(ToolBoxIOptionControl),
    new PropertyMetadata(false));


        /// <summary>
        /// Bubble routing lets an ancestor element handle these events for every tile below it.
        /// </summary>
        public static readonly RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToolBoxIOptionControl));
        public static readonly RoutedEvent StaredEvent = EventManager.RegisterRoutedEvent("Stared", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToolBoxIOptionControl));
        public static readonly RoutedEvent UnStaredEvent = EventManager.RegisterRoutedEvent("UnStared", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToolBoxIOptionControl));

        public bool IsDefault
        {
            get { return (bool)GetValue(IsDefaultProperty); }
            set { SetValue(IsDefaultProperty, value); }
        }

        public ImageSource BackImage
        {
            get { return (ImageSource)GetValue(BackImageProperty); }
            set { SetValue(BackImageProperty, value); }
        }

        public Brush TagBackColor
        {
            get { return (Brush)GetValue(TagBackColorProperty); }
            set { SetValue(TagBackColorProperty, value); }
        }

        public string TagText
        {
            get { return (string)GetValue(TagTextProperty); }
            set { SetValue(TagTextProperty, value); }
        }

        public string NameText
        {
            get { return (string)GetValue(NameTextProperty); }
            set { SetValue(NameTextProperty, value); }
        }


        public string DescriptionToolTip
        {
            get { return (string)GetValue(DescriptionToolTipProperty); }
            set { SetValue(DescriptionToolTipProperty, value); }
        }

        public bool IsStared
        {
            get { return (bool)GetValue(IsStaredProperty); }
            set { SetValue(IsStaredProperty, value); }
        }
        #endregion
        #region Events
        /// <summary>
        /// The CLR event forwards to AddHandler and RemoveHandler, so handlers attached in XAML or
        /// code go through the routed-event system instead of a delegate field.
        /// </summary>
        public event RoutedEventHandler Click
        {
            add
            {
                this.AddHandler(ClickEvent, value);
            }
            remove
            {
                this.RemoveHandler(ClickEvent, value);
            }
        }

        public event RoutedEventHandler Stared
        {
            add
            {
                this.AddHandler(StaredEvent, value);
            }
            remove
            {
                this.RemoveHandler(StaredEvent, value);
            }
        }
        public event RoutedEventHandler UnStared
        {
            add
            {
                this.AddHandler(UnStaredEvent, value);
            }
            remove
            {
                this.RemoveHandler(UnStaredEvent, value);
            }
        }
        #endregion

        /// <summary>
        /// Raised on press, not release, with this control as source; e is not marked handled, so
        /// the mouse event keeps bubbling too.
        /// </summary>
        private void Border_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            var clickEvent = new RoutedEventArgs(ClickEvent);
            RaiseEvent(clickEvent);
        }

        private void testborder_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The clip is rebuilt from the new size because a fixed geometry would not follow the
            // border when it grows or shrinks.
            var control = sender as Border;
            var rectCilp = CreateRadiusGeometry(e.NewSize, 10, 10);
            control.Clip = rectCilp;
        }

        /// <summary>
        /// Builds an outline clockwise from just right of the top-left corner. Example: size
        /// 200x100 with radii 10 goes from (10,0) to (190,0), arcs to (200,10), runs down to
        /// (200,100), across to (0,100), up to (0,10) and arcs back to (10,0).
        /// </summary>
        private PathGeometry CreateRadiusGeometry(Size size, double topLeftRadius, double topRightRadius)
        {
            PathFigure figure = new PathFigure { StartPoint = new System.Windows.Point(topLeftRadius, 0) };
            figure.Segments.Add(new LineSegment(new System.Windows.Point(size.Width - topRightRadius, 0), true));
            // Zero rotation, small arc, clockwise sweep: a quarter circle from the top edge to the
            // right edge.
            figure.Segments.Add(new ArcSegment(new System.Windows.Point(size.Width, topRightRadius), new System.Windows.Size(topRightRadius, topRightRadius), 0, false, SweepDirection.Clockwise, true));

            figure.Segments.Add(new LineSegment(new System.Windows.Point(size.Width, size.Height), true));
            figure.Segments.Add(new LineSegment(new System.Windows.Point(0, size.Height), true));
            figure.Segments.Add(new LineSegment(new System.Windows.Point(0, topLeftRadius), true));
            figure.Segments.Add(new ArcSegment(new System.Windows.Point(topLeftRadius, 0), new System.Windows.Size(topLeftRadius, topLeftRadius), 0, false, SweepDirection.Clockwise, true));
            PathGeometry pathGeometry = new PathGeometry();
            // Only the top corners are rounded; the bottom corners are plain line joins at
            // (size.Width, size.Height) and (0, size.Height).
            pathGeometry.Figures.Add(figure);
            return pathGeometry;
        }
    }
}
