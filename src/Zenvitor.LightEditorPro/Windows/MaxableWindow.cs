/*
 * Keeps its own WindowState that hides the base Window state, so maximize and restore go through
 * custom logic. Setting it first records or clears restore bounds, then applies the change to the
 * real window. Maximized is emulated: the base window stays Normal and is sized to a rectangle
 * from ScreenHelper, and the margin and rounded corners are dropped. The base StateChanged event
 * feeds maximize and restore-from-minimize back into the shadow state. Template parts arrive in
 * OnApplyTemplate and the view model on Loaded, so each use checks for null.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;
using RecCloud.CustomControl;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Windows
{
    public class MaxableWindow : DialogOwnerWindow
    {
        /// <summary>
        /// When true, returning from maximized to Normal places the restored window relative to the
        /// mouse cursor instead of at the saved bounds.
        /// </summary>
        public bool IsToMouse { get; set; } = false;
        #region 成员变量

        private MaxableWindowViewModel vm;
        /// <summary>
        /// Bounds captured just before maximizing. They are set to Rect.Empty on minimize, which
        /// tells OnWindowStateChanged to keep the current position when going back to Normal.
        /// </summary>
        private Rect restoreBounds;

        //最大化时去除border
        private Border topBorder;
        private Border bottomBorder;

        private Grid gridRoot;

        /// <summary>
        /// Shadow state returned by the new WindowState property. It can read Maximized while
        /// base.WindowState is Normal.
        /// </summary>
        private WindowState windowState = WindowState.Normal; //窗口状态

        /// <summary>
        /// Resize grip width handed to the view model when not maximized; the maximized branch sets
        /// 10 instead.
        /// </summary>
        protected readonly int resizeBorder = 14;

        #endregion

        #region Public 静态构造函数

        static MaxableWindow()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MaxableWindow), new FrameworkPropertyMetadata(typeof(MaxableWindow)));
        }

        #endregion

        #region Public 属性

        /// <summary>
        /// The setter does nothing when the value is unchanged. Otherwise OnWindowStateChanging
        /// sees the old state before it is stored, and OnWindowStateChanged runs after.
        /// </summary>
        public new WindowState WindowState
        {
            get
            {
                return windowState;
            }
            set
            {
                if (windowState != value)
                {
                    OnWindowStateChanging(windowState, value);
                    windowState = value;
                    OnWindowStateChanged();
                }
            }
        }

        /// <summary>
        /// Reads and writes the real Window.WindowState, bypassing the shadow state and its
        /// handlers.
        /// </summary>
        public WindowState BaseWindowState
        {
            get { return base.WindowState; }
            set { base.WindowState = value; }
        }

        protected MaxableWindowViewModel MWVM
        {
            get
            {
                return vm;
            }
        }


        protected Rect RestoreBoundsNew
        {
            get { return restoreBounds; }
            set { restoreBounds = value; }
        }

        protected Border TopBorder
        {
            get { return topBorder; }
        }

        protected Border BottomBorder
        {
            get { return bottomBorder; }
        }

        protected Grid GridRoot
        {
            get { return gridRoot; }
        }

        #endregion

        #region Public 方法

        public MaxableWindow()
        {
            FontFamily = MediaFonts.FontFamilyDefault;

            Icon = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Icons/lightEditorLight.png")); 
            Loaded += OnLoaded;

            StateChanged += OnMaxableWindowStateChanged;
        }

        #endregion

        #region 事件

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Any other DataContext leaves vm null, and every later view-model update is skipped.
            vm = DataContext as MaxableWindowViewModel;

            if (vm != null)
            {
                vm.BoundedWindow = this;
                vm.ResizeBorder = resizeBorder;
            }

            if (gridRoot != null)
            {
                gridRoot.Margin = new Thickness(10);
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            if (vm != null)
            {
                // Detaches the closed window so the view model no longer references it.
                vm.BoundedWindow = null;
            }
        }


        protected override void OnMouseLeftButtonDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            
        }

        protected override void OnMouseUp(System.Windows.Input.MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);

        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Names must match the control template; a part that is not found stays null.
            gridRoot = Template.FindName("gridRoot", this) as Grid;

            topBorder = Template.FindName("topBorder", this) as Border;
            bottomBorder = Template.FindName("bottomBorder", this) as Border;
        }


        #endregion

        #region 事件2  

        private void OnMaxableWindowStateChanged(object sender, EventArgs e)
        {

            // A maximize of the base window that did not go through the shadow property is routed
            // into it. The setter then puts the base window back to Normal and sizes it.
            if (base.WindowState == WindowState.Maximized)
            {
                WindowState = WindowState.Maximized;
            }
            else if (base.WindowState == WindowState.Normal && windowState == WindowState.Minimized)
            {
                // After a minimize, the base window coming back to Normal must also move the
                // shadow state to Normal so both agree.
                WindowState = WindowState.Normal;
            }
        }

        private void OnWindowStateChanging(WindowState oldState, WindowState newState)
        {
            // With IsMinWindow set, restoreBounds keeps whatever it held before.
            if (IsMinWindow)
                return;
            if (newState == WindowState.Maximized)
            {
                // Captured before the change, while the window still has its normal size.
                restoreBounds = this.GetBounds();
            }
            else if (newState == WindowState.Minimized)
            {
                // Emptied so that a later return to Normal does not move or resize the window.
                restoreBounds = Rect.Empty;
            }
        }

        private void OnWindowStateChanged()
        {
            if (windowState == WindowState.Minimized)
            {
                base.WindowState = WindowState.Minimized;
            }
            else if (windowState == WindowState.Normal)
            {
                base.WindowState = WindowState.Normal;

                if (!restoreBounds.IsEmpty)
                {
                   
                    if (IsToMouse)
                    {
                        // Converts screen pixels to device-independent units. For example, at 150%
                        // scaling M11 is 1.5, so a screen X of 1500 becomes 1000.
                        PresentationSource source = PresentationSource.FromVisual(this);
                        // These are the settings we will use to adapt        
                        // from Device Independent units to Pixels       
                        double xScaleFactor = 1.0;
                        double yScaleFactor = 1.0;
                        if (source != null)
                        {
                            // Get transform from the Visual to display     
                            Matrix m = source.CompositionTarget.TransformToDevice;
                            xScaleFactor = m.M11;
                            yScaleFactor = m.M22;
                        }
                        Point position = System.Windows.Input.Mouse.GetPosition(this);
                        Point point = this.PointToScreen(position);

                        Point device = new Point(point.X / xScaleFactor, point.Y / yScaleFactor);

                        var left = 0.0;
                        // Half the restored width decides which edge the cursor is near. For
                        // example, a restored width of 800 gives 400.
                        var toLeft = restoreBounds.Width / 2;          
                        if (position.X < toLeft)//鼠标在左半区
                        {
                            // The restored window keeps the current left edge, shifted by the
                            // shadow. For example, current left 0 and cursor X 100 give left -10.
                            left = device.X - position.X - 10;//10为窗口阴影宽度
                        }
                        else if ((this.ActualWidth - position.X) < toLeft)//鼠标在右半区
                        {
                            // The restored right edge keeps the cursor's distance to the right
                            // edge. For example, ActualWidth 1920, cursor X 1800 and width 800
                            // give 1800 - 680 + 10 = 1130.
                            left = device.X - (restoreBounds.Width - (this.ActualWidth - position.X)) + 10;
                        }
                        else//鼠标在全屏模式下屏幕中间
                        {
                            // The cursor keeps the same fraction of the width. For example, X 960
                            // of 1920 with width 800 gives left 960 - 400 = 560, so the cursor
                            // stays mid-window.
                            left = device.X - position.X / this.ActualWidth * restoreBounds.Width;
                        }
                        // Top keeps the current top edge, shifted up by the shadow height.
                        var top = device.Y - position.Y - 10;//10为窗口阴影高度
                        this.SetBounds(new Rect(left, top, restoreBounds.Width, restoreBounds.Height));
                    }
                    else
                    {
                        // Returns exactly to the bounds saved before maximizing.
                        this.SetBounds(restoreBounds);
                    }
                    
                    if (vm != null)
                        vm.ResizeBorder = resizeBorder;
                }
            }
            else
            {
                // The base window stays Normal; the maximized look comes from sizing it to the
                // rectangle ScreenHelper returns for this window's handle, passed through
                // CoordinateHelper.
                base.WindowState = WindowState.Normal;

                var rect = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenWorkingArea(this.GetHandle()));

                this.Visibility = Visibility.Hidden;
                this.SetBounds(new Rect(rect.Left, rect.Top, rect.Width, rect.Height));
                this.Visibility = Visibility.Visible;

                // A maximized window uses a grip of 10 instead of resizeBorder's 14.
                if (vm != null)
                    vm.ResizeBorder = 10;
            }

            // Chrome is updated for every state, minimized included.
            var maximized = windowState == WindowState.Maximized;

            if (gridRoot != null)
            {
                // The margin of 10 leaves room for the shadow and matches the value set in
                // OnLoaded.
                gridRoot.Margin = new Thickness(maximized ? 0 : 10);
            }
            if (topBorder != null)
            {
                // The top border rounds only its upper corners and the bottom border only its
                // lower ones, so together they form one rounded frame.
                topBorder.CornerRadius = maximized ? new CornerRadius(0) : new CornerRadius(12, 12, 0, 0);
            }
            if (bottomBorder != null)
            {
                bottomBorder.CornerRadius = maximized ? new CornerRadius(0) : new CornerRadius(0, 0, 12, 12);
            }
            if (vm != null)
            {
                // Lets bindings on the view model follow the shadow state rather than
                // base.WindowState.
                vm.IsMaximized = maximized;
            }
        }

        #endregion
        public bool IsFullPlay { get; set; }
        #region 最小化窗口属性
        /// <summary>
        /// When true, OnWindowStateChanging leaves restoreBounds unchanged.
        /// </summary>
        public bool IsMinWindow { get; set; }
        #endregion

    }
}
