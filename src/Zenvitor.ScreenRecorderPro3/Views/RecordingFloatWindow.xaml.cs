/*
 * Runs the floating control bar shown while recording, and tucks it into a screen edge when it is
 * dragged against one. Once content has rendered, InitStoryboard builds hide and reveal
 * storyboards from the measured size of root. EdgeCheck snaps the window to the nearest edge and
 * starts the matching hide storyboard. Mouse enter and drag start the reveal storyboards, and
 * mouse leave hides the bar again. Window_Loaded hands the view model callbacks for positioning
 * and display. It also subscribes to language and settings changes so tooltips and display state
 * stay current.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using System.Windows.Shapes;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// RecordingFloatWindow.xaml 的交互逻辑
    /// </summary>
    public partial class RecordingFloatWindow
    {
        /// <summary>
        /// Edge the window is snapped to. There is no Bottom member because CheckNearBorder only
        /// clamps the bottom edge and reports None.
        /// </summary>
        private enum NearBorder
        {
            None,
            Left,
            Top,
            Right
        }

        /// <summary>
        /// AllowsTransparency can only be set before the window is first shown, so it is set here
        /// in the constructor. The popup drag behavior lets the stop popup be moved on its own.
        /// </summary>
        public RecordingFloatWindow()
        {
            this.InitializeComponent();
            this.FontFamily = MediaFonts.FontFamilyDefault;
            new PopupDragMoveBehavior().Attach(this.popRecordingStop);
            if (!AppSettings.IsWin10)
            {
                this.AllowsTransparency = true;
            }
            this.ContentRendered += RecordingFloatWindow_ContentRendered;
        }

        /// <summary>
        /// Storyboards are built here rather than in the constructor because they read
        /// root.ActualWidth and ActualHeight, which are only measured once content has rendered.
        /// </summary>
        private void RecordingFloatWindow_ContentRendered(object sender, EventArgs e)
        {
            this.InitStoryboard();
            this.loadFlipStoryBoard.Begin();
            this.EdgeCheck();
        }

        /// <summary>
        /// This is null when DataContext is not a FloatDialogViewModel. Window_Loaded and
        /// AddOpacityItems dereference it without a check.
        /// </summary>
        private FloatDialogViewModel FloatVM => this.DataContext as FloatDialogViewModel;

        /// <summary>
        /// Shared click handler that dispatches on the sender's x:Name. Names not listed here fall
        /// through with no action.
        /// </summary>
        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
            var control = sender as Control;
            if (control != null)
            {
                switch (control.Name)
                {
                    // In this code, this button only reports a usage event and does nothing else.
                    case "btnShowMainWindow":

                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "mainpanel");
                        break;

                    case "btnRecordingDisplay":

                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,"clicks_of_float_display_at_mainpanel",1);
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "window_display");
                        SetDisplayWindowHelper.Show(ViewModelLocator.Instance.Float, "Float");

                        break;
                    case "btnRecordingStop":
                        RecordingStopDialogHelper.Show(ViewModelLocator.Instance.Float, "Float");
                        break;
                }
            }
        }

        private void ContextMenu_Opened(object sender, RoutedEventArgs e)
        {
        }

        private void ContextMenu_Closed(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Last edge found by CheckNearBorder. EdgeCheck uses it to choose which hide storyboard to
        /// run.
        /// </summary>
        private NearBorder curNearBoard;

        /// <summary>
        /// Tests edges in the order Right, Top, Left, so a window in the top-right corner counts as
        /// Right. With reset set, it moves the window flush to that edge. Bounds come from the
        /// screen that holds the window handle and are converted to device-independent units to
        /// match Left and Top. The bottom edge is clamped whenever it overflows, and the method
        /// then returns None.
        /// </summary>
        private NearBorder CheckNearBorder(bool reset)
        {
            var rect = ScreenHelper.GetHandleInsideScreenBounds(this.GetHandle(), false).ToDeviceIndependent();
            if ((this.Left + this.ActualWidth) >= rect.Right)
            {
                if (reset)
                {
                    this.Left = rect.Right - this.ActualWidth;
                }
                return NearBorder.Right;
            }
            if (this.Top <= rect.Top)
            {
                if (reset)
                {
                    this.Top = rect.Top;
                }
                return NearBorder.Top;
            }
            if (Left <= rect.Left)
            {
                if (reset)
                {
                    this.Left = rect.Left;
                }
                return NearBorder.Left;
            }
            // This clamp does not check reset, so it applies on every call that gets this far.
            if ((this.Top + this.ActualHeight) >= rect.Bottom)
            {
                this.Top = rect.Bottom - this.ActualHeight;
            }
            return NearBorder.None;
        }

        /// <summary>
        /// Six storyboards form three pairs, one pair per edge: a forward one that hides the bar
        /// and a reverse one that brings it back. InitStoryboard fills them in.
        /// </summary>
        private Storyboard rightStoryboard = new Storyboard();
        private Storyboard leftStoryboard = new Storyboard();
        private Storyboard rightStorybaordReverse = new Storyboard();
        private Storyboard leftStoryboardReverse = new Storyboard();
        private Storyboard topStoryboard = new Storyboard();
        private Storyboard topReverseStoryboard = new Storyboard();
        /// <summary>
        /// These three come from XAML resources and stay null until InitStoryboard runs, which is
        /// why OnPropertyChanged checks loadFlipStoryBoard for null.
        /// </summary>
        private Storyboard loadFlipStoryBoard;
        private Storyboard flipButtonStoryBoard;
        private Storyboard flipTimeStoryBoard;


        /// <summary>
        /// All sizes are captured from root at call time. If root is resized later, the docked
        /// offsets and clip rectangles keep their old values.
        /// </summary>
        private void InitStoryboard()
        {
            loadFlipStoryBoard = FindResource("LoadFlip") as Storyboard;
            flipButtonStoryBoard = FindResource("FlipButton") as Storyboard;
            flipTimeStoryBoard = FindResource("FlipTime") as Storyboard;

            var cubicEase = new CubicEase() { EasingMode = EasingMode.EaseOut };
            var circleEase = new CircleEase() { EasingMode = EasingMode.EaseOut };

            // Fades root to 0.7 opacity. Its own 500 ms BeginTime is added to each parent
            // storyboard's 5 s delay, so the fade starts 5.5 s after Begin. The same instance is
            // added to all three forward storyboards.
            var showCtlStory = new DoubleAnimation()
            {
                Duration = TimeSpan.FromMilliseconds(500),
                BeginTime = TimeSpan.FromMilliseconds(500),
                To = 0.7,
                EasingFunction = circleEase
            };

            // Restores full opacity within 200 ms. The same instance is added to all three reverse
            // storyboards.
            var hideCtlStory = new DoubleAnimation()
            {
                Duration = TimeSpan.FromMilliseconds(200),
                To = 1,
                EasingFunction = cubicEase
            };

            Storyboard.SetTarget(showCtlStory, root);
            Storyboard.SetTargetProperty(showCtlStory, new PropertyPath("Opacity"));

            Storyboard.SetTarget(hideCtlStory, root);
            Storyboard.SetTargetProperty(hideCtlStory, new PropertyPath("Opacity"));

            // Starts the clip at the full size of root so that the left-hide animation has a known
            // starting rectangle.
            RectangleClip.Rect = new Rect(0, 0, root.ActualWidth, root.ActualHeight);
            // Right hide: slides the content right by its width minus 100, leaving 100 units on
            // screen. For example, with a width of 400, X goes to 300.
            var animation = new DoubleAnimation()
            {
                To = root.ActualWidth - 100,
                EasingFunction = circleEase,
                Duration = TimeSpan.FromMilliseconds(500)
            };

            rightStoryboard.BeginTime = TimeSpan.FromSeconds(5);
            rightStoryboard.Children.Add(animation);
            Storyboard.SetTarget(animation, ContentBorder);
            Storyboard.SetTargetProperty(animation, new PropertyPath("(Border.RenderTransform).(TranslateTransform.X)"));
            rightStoryboard.Children.Add(showCtlStory);

            //reverse

            var animationReverse = new DoubleAnimation()
            {
                To = 0,
                EasingFunction = cubicEase,
                Duration = TimeSpan.FromMilliseconds(300)
            };

            rightStorybaordReverse.Children.Add(animationReverse);
            Storyboard.SetTarget(animationReverse, ContentBorder);
            Storyboard.SetTargetProperty(animationReverse, new PropertyPath("(Border.RenderTransform).(TranslateTransform.X)"));
            rightStorybaordReverse.Children.Add(hideCtlStory);


            // Left hide: shrinks the clip to the leftmost 100 units instead of translating the
            // content.
            var leftAnimation = new RectAnimation()
            {
                To = new Rect(0, 0, 100, root.ActualHeight),
                EasingFunction = circleEase,
                Duration = TimeSpan.FromMilliseconds(500)
            };

            leftStoryboard.BeginTime = TimeSpan.FromSeconds(5);
            leftStoryboard.Children.Add(leftAnimation);
            Storyboard.SetTarget(leftAnimation, root);
            Storyboard.SetTargetProperty(leftAnimation,
                new PropertyPath("(Grid.Clip).(RectangleGeometry.Rect)"));
            leftStoryboard.Children.Add(showCtlStory);

            var leftReverseAnimation = new RectAnimation()
            {
                To = new Rect(0, 0, root.ActualWidth, root.ActualHeight),
                EasingFunction = cubicEase,
                Duration = TimeSpan.FromMilliseconds(300)
            };
   

            leftStoryboardReverse.Children.Add(leftReverseAnimation);
            Storyboard.SetTarget(leftReverseAnimation, root);
            Storyboard.SetTargetProperty(leftReverseAnimation,
                new PropertyPath("(Grid.Clip).(RectangleGeometry.Rect)"));
            leftStoryboardReverse.Children.Add(hideCtlStory);

            // Top hide: moves the content up so that only an 8-unit strip stays visible. For
            // example, with a height of 48, Y goes to -40.
            var topAnimation = new DoubleAnimation()
            {
                To = 8 - root.ActualHeight,
                EasingFunction = circleEase,
                Duration = TimeSpan.FromMilliseconds(500)
            };

            topStoryboard.BeginTime = TimeSpan.FromSeconds(5);
            topStoryboard.Children.Add(topAnimation);
            Storyboard.SetTarget(topAnimation, ContentBorder);
            Storyboard.SetTargetProperty(topAnimation,
                new PropertyPath("(Border.RenderTransform).(TranslateTransform.Y)"));
            topStoryboard.Children.Add(showCtlStory);

            var topReverseAnimation = new DoubleAnimation()
            {
                To = 0,
                EasingFunction = cubicEase,
                Duration = TimeSpan.FromMilliseconds(300)
            };
            topReverseStoryboard.Children.Add(topReverseAnimation);
            Storyboard.SetTarget(topReverseAnimation, ContentBorder);
            Storyboard.SetTargetProperty(topReverseAnimation,
                new PropertyPath("(Border.RenderTransform).(TranslateTransform.Y)"));
            topReverseStoryboard.Children.Add(hideCtlStory);

            // The first-use tip is wired only while the FloatGuide setting is on.
            if (AppSettings.FloatGuide)
            {
                leftStoryboard.Completed += Storyboard_Completed;
                rightStoryboard.Completed += Storyboard_Completed;
                topStoryboard.Completed += Storyboard_Completed;
            }
        }

        /// <summary>
        /// Shows the tip after the first hide animation finishes. All three handlers are then
        /// removed so the tip appears only once per window.
        /// </summary>
        private void Storyboard_Completed(object sender, EventArgs e)
        {
            this.borderTip.Visibility = Visibility.Visible;

            leftStoryboard.Completed -= Storyboard_Completed;
            rightStoryboard.Completed -= Storyboard_Completed;
            topStoryboard.Completed -= Storyboard_Completed;
        }

        /// <summary>
        /// Builds one menu item per opacity value from the view model. The header is a truncated
        /// percentage, for example 0.5 gives "50%", and the raw value is kept in Tag.
        /// </summary>
        private void AddOpacityItems()
        {
            this.miOpacity.Items.Clear();

            foreach (var size in FloatVM.Opacities)
            {
                var item = new MenuItem()
                {
                    Header = $"{(int)(size * 100)}%",
                    Tag = size
                };

                this.miOpacity.Items.Add(item);
            }
        }


        /// <summary>
        /// Any hover hides the first-use tip and turns the guide setting off for good. The method
        /// also serves as the reveal routine for Window_MouseLeftButtonDown, which passes null for
        /// the event args, so the args must stay unused here.
        /// </summary>
        private void ContentBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            if (this.borderTip.Visibility == Visibility.Visible)
            {
                this.borderTip.Visibility = Visibility.Collapsed;
                AppSettings.FloatGuide = false;
            }

            // When the bar is fully tucked right and no drag is in progress, the reveal waits 2 s,
            // so a brief pass of the mouse does not pop it out. Otherwise the reveal is immediate.
            if (((ContentBorder.RenderTransform)as TranslateTransform).X == (root.ActualWidth - 100) && Mouse.LeftButton != MouseButtonState.Pressed)
            {
                rightStorybaordReverse.BeginTime = TimeSpan.FromSeconds(2);
            }
            else
            {
                rightStorybaordReverse.BeginTime = TimeSpan.Zero;
            }

            if (RectangleClip.Rect.Width == 100 && Mouse.LeftButton != MouseButtonState.Pressed)
            {
                leftStoryboardReverse.BeginTime = TimeSpan.FromSeconds(2);
            }
            else
            {
                leftStoryboardReverse.BeginTime = TimeSpan.Zero;
            }
            // All three reverse storyboards run whatever edge is active. On a side that is not
            // tucked, they animate to the value the property already has.
            rightStorybaordReverse.Begin();
            leftStoryboardReverse.Begin();
            topReverseStoryboard.Begin();
            flipButtonStoryBoard.Begin();
        }

        private void btnStop_Click(object sender, RoutedEventArgs e)
        {
            ((ContentBorder.RenderTransform) as TranslateTransform).X = 0.0;
        }

        /// <summary>
        /// Reveals the bar first, with the button pressed so there is no delay. It then runs
        /// DragMove, which blocks until the button is released, and afterwards snaps the window to
        /// the nearest edge.
        /// </summary>
        private void Window_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.ButtonState == MouseButtonState.Pressed)
            {
                this.ContentBorder_MouseEnter(this, null);
                this.DragMove();
                this.curNearBoard = this.CheckNearBorder(true);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Leaving the window starts the time flip and re-evaluates docking, which starts the
        /// matching hide storyboard.
        /// </summary>
        private void Window_MouseLeave(object sender, MouseEventArgs e)
        {
            flipTimeStoryBoard?.Begin();
            EdgeCheck();
        }

        /// <summary>
        /// The 5 s delay applies only when the bar is still fully shown. If it is partly hidden,
        /// for example after an interrupted animation, it hides again at once. The tip is aligned
        /// to the docked edge.
        /// </summary>
        private void EdgeCheck()
        {
            //角落时状态转变
            curNearBoard = CheckNearBorder(true);
            switch (curNearBoard)
            {
                case NearBorder.Left:
                    if (RectangleClip.Rect.Width == root.ActualWidth)
                    {
                        leftStoryboard.BeginTime = TimeSpan.FromSeconds(5);
                    }
                    else
                    {
                        leftStoryboard.BeginTime = TimeSpan.Zero;
                    }
                    borderTip.HorizontalAlignment = HorizontalAlignment.Left;
                    leftStoryboard.Begin();
                    break;
                case NearBorder.Top:
                    if (((ContentBorder.RenderTransform) as TranslateTransform).Y == 0)
                    {
                        topStoryboard.BeginTime = TimeSpan.FromSeconds(5);
                    }
                    else
                    {
                        topStoryboard.BeginTime = TimeSpan.Zero;
                    }
                    borderTip.HorizontalAlignment = HorizontalAlignment.Center;
                    topStoryboard.Begin();
                    break;
                case NearBorder.Right:
                    borderTip.HorizontalAlignment = HorizontalAlignment.Right;
                    if (((ContentBorder.RenderTransform) as TranslateTransform).X == 0)
                    {
                        rightStoryboard.BeginTime = TimeSpan.FromSeconds(5);
                    }
                    else
                    {
                        rightStoryboard.BeginTime = TimeSpan.Zero;
                    }
                    rightStoryboard.Begin();
                    break;
            }
        }

        /// <summary>
        /// This runs before ContentRendered. It registers this window's callbacks on the view model
        /// so the view model can move the window and toggle its display. It then positions the
        /// window and applies the initial tooltips.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.AddOpacityItems();

            FloatVM.FloatDialogWindow = this;
            FloatVM.UpdateWindowLocationToRecRegion = UpdateWindowLocationToRecRegion;
            FloatVM.SetDisplay = SetDisPlay;

            FloatVM.UpdateWindowLocation();

            this.DisableAltF4();
            this.DisableMaxmizebox(true);



            this.OnLanguageChanged();
            Localization.Localization.LanguageChanged += this.OnLanguageChanged;

            OptionsDialogViewModel.SaveInfoEvent += OnLanguageChanged;

            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
            SetDisPlay(true);
        }

        /// <summary>
        /// Only a change to the RecDisplay setting re-applies the display state.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "RecDisplay")
                SetDisPlay(true);
        }

        /// <summary>
        /// Rebuilds every tooltip so its text follows the current language and hotkeys. Pause and
        /// Resume show the same pause/resume hotkey. The gray tooltip style is loaded from a fresh
        /// resource dictionary on each call.
        /// </summary>
        private void OnLanguageChanged()
        {
            var resource = new ResourceDictionary() { Source = new Uri("pack://application:,,,/Themes/ToolTip.xaml", UriKind.Absolute) };
            Style style = resource["ToolTipStyleGray"] as Style;
            this.btnShowMainWindow.ToolTip = new ToolTip()
            {
                Content = Localization.Localization.Get("ShowMainPanel"),
                Style = style
            };

            this.btnScreenshot.ToolTip = new ToolTip()
            {
                Content = this.btnScreenshot.GetButtonTooltipWithHotkey(Localization.Localization.Get("TakeScreenshot"), AppSettings.HotkeyScreenshot),
                Style = style
            };

            this.btnSpotLight.ToolTip = new ToolTip()
            {
                Content = this.btnSpotLight.GetButtonTooltipWithHotkey(Localization.Localization.Get("SpotLight"), AppSettings.HotkeySpotLight),
                Style = style
            };

            this.btnEdit.ToolTip = new ToolTip()
            {
                Content = this.btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Painting"), AppSettings.HotkeyRecEdit),
                Style = style
            };

            this.btnPause.ToolTip = new ToolTip()
            {
                Content = this.btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Pause"), AppSettings.HotkeyRecPauseResume),
                Style = style
            };

            this.btnResume.ToolTip = new ToolTip()
            {
                Content = this.btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Resume"), AppSettings.HotkeyRecPauseResume),
                Style = style
            };

            this.btnStop.ToolTip = new ToolTip()
            {
                Content = this.btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Stop"), AppSettings.HotkeyRecStartStop),
                Style = style
            };
        }

        /// <summary>
        /// The screen is chosen by the center of the recording rectangle. In full-screen mode, the
        /// window is right-aligned and sits one window height above the bottom of the work area.
        /// Otherwise it is placed under the region's bottom-right corner, 18 units right of it and
        /// 11 below. For example, with Right=800, Bottom=600 and Width=300, the result is Left=518
        /// and Top=611.
        /// </summary>
        public void UpdateWindowLocationToRecRegion(bool fullScreen, System.Drawing.Rectangle recRect)
        {
            var rectWorkArea = ScreenHelper.GetPointInsideScreenWorkingArea(new System.Drawing.Point(recRect.Left + (recRect.Width / 2), recRect.Top + (recRect.Height / 2))).ToDeviceIndependent();
            if (fullScreen)
            {
                this.Left = rectWorkArea.Right - this.Width;
                this.Top = rectWorkArea.Bottom - (this.Height * 2);
            }
            else
            {
                recRect = recRect.ToDeviceIndependent();

                double offsetY = 4;
                double left = recRect.Right - this.Width + 22 - offsetY;
                double top = recRect.Bottom + offsetY + 5 + 2;
                // If the window would overflow the work area below, it goes 11 units above the
                // region instead. If that is above the work area too, it is pinned to the bottom
                // of the work area.
                if ((top + this.Height) > rectWorkArea.Bottom)
                {
                    top = recRect.Top - offsetY - 5 - this.Height - 2;
                }

                if (top < rectWorkArea.Top)
                {
                    top = rectWorkArea.Bottom - this.Height - 5 + 5;

                }

                this.Left = left;
                Console.WriteLine("****************************2");
                this.Top = top;
            }
        }

        /// <summary>
        /// Passes this window's handle and the flag to the helper, which applies the display
        /// setting to it.
        /// </summary>
        private void SetDisPlay(bool visibility)
        {
            WindowHelper.IsWindowSetDisplay(this.GetHandle(), visibility);
        }

        /// <summary>
        /// Each time the window becomes visible, it is returned to its fully shown state and
        /// docking is re-checked. Toggling Topmost off and on brings an ownerless window back to
        /// the top of the z-order.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);

            if (e.Property.Name == "Visibility")
            {
                if (this.Visibility == Visibility.Visible)
                {
                    if (this.Owner == null)
                    {
                        this.Topmost = false;
                        this.Topmost = true;
                    }

                    this.ContentBorder.RenderTransform.SetCurrentValue(TranslateTransform.XProperty, 0d);
                    this.RectangleClip.SetCurrentValue(RectangleGeometry.RectProperty, new Rect(0, 0, root.ActualWidth, root.ActualHeight));
                    this.root.SetCurrentValue(Grid.OpacityProperty, 1d);

                    // loadFlipStoryBoard is null until ContentRendered has run. On the first show,
                    // that handler starts the flip and edge check itself.
                    if (this.loadFlipStoryBoard != null)
                    {
                        this.loadFlipStoryBoard.Begin();
                        EdgeCheck();
                    }
                }
            }
        }
    }
}
