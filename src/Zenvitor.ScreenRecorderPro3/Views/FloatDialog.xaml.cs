/*
 * Runs a small topmost floating window that sits beside the recording region, can be dragged, and
 * tucks itself against the top, left or right screen edge when left alone. Three dispatcher timers
 * drive it: a one-second timer counts idle ticks and then starts a 20 ms timer that finds the
 * nearest edge and shrinks or regrows the window step by step, while a 50 ms timer decides when a
 * hover should expand a tucked window. Shared flags such as mouseInWindow, autoHiding,
 * timerStarted and IsHided carry state between the mouse handlers and these ticks. When the window
 * loads, the view model receives callbacks for placement and display setup. Audio-level changes
 * are averaged and passed to a spectrum visual owned by a separate STA thread.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using System.Windows.Threading;
using Threading = System.Threading;
using System.Windows.Interop;
using Drawing = System.Drawing;

using Zenvitor.Utils.WinAPI;
using Interop = Zenvitor.Utils.WinAPI.Interop;
using DisplayAffinity = Zenvitor.Utils.WinAPI.Interop.User32.DisplayAffinity;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows.Interactivity;
using System.Threading;
using System.Windows.Resources;
using System.Windows.Media.TextFormatting;
using System.Windows.Markup;

namespace Zenvitor.ScreenRecorderPro3.Views
{
	using Drawing = System.Drawing;

	/// <summary>
	/// Interaction logic for FloatDialog.xaml
	/// </summary>
	public partial class FloatDialog : Window
	{
		/// <summary>
		/// timerRender (20 ms) animates docking, timerAutoHide (1 s) counts idle ticks before
		/// docking begins, and timerGridEnter (50 ms) polls whether a hover has lasted long enough
		/// to expand the window.
		/// </summary>
		private DispatcherTimer timerRender, timerAutoHide, timerGridEnter;
		/// <summary>
		/// True while timerRender runs; checked so the idle countdown and the hover logic start it
		/// only once.
		/// </summary>
		private bool timerStarted;
		/// <summary>
		/// True while a collapse or expand step has not yet reached its end size; drag start and
		/// mouse leave skip part of their work while it is set.
		/// </summary>
		private bool autoHiding;
		/// <summary>
		/// One-second ticks since the countdown was last reset, compared with waiteTime.
		/// </summary>
		private int autoHideTickCount;

		private bool mouseDownMoving; // 鼠标按下滑动标识
		private bool suspendAutoHide; // 菜单打开/关闭时hover效果与关闭窗口隐藏冲突，故做此标志

		/// <summary>
		/// 悬浮窗离屏幕边缘的间距，showMagin = 悬浮窗外部白色部分Info.Margin - 该值
		/// </summary>
		static readonly Thickness backImagePadding = new Thickness(8);

		/// <summary>
		/// Edge found by the latest render tick; OnGridEnterTick reads it to expand at once when
		/// the window is docked at the top.
		/// </summary>
		private NearBorder curNearBoard = NearBorder.None;

		/// <summary>
		/// No bottom case exists, so CheckNearBorder never reports one and a window at the bottom
		/// never collapses.
		/// </summary>
		private enum NearBorder
		{
			None,
			Left,
			Top,
			Right
		}

		/// <summary>
		/// Set by FloatTouchEnter and cleared on mouse leave; the Move methods grow the window
		/// while it is true and shrink it otherwise.
		/// </summary>
		private bool mouseInWindow = false;

		/// <summary>
		/// Collapsed sizes include the 8 DIP padding on both sides, so minWidth is 116 and
		/// minHeight is 26, leaving 100 and 10 DIP of content.
		/// </summary>
		private readonly double minWidth = backImagePadding.Left + backImagePadding.Right + 100;
		private readonly double minHeight = backImagePadding.Top + backImagePadding.Bottom + 10;
		/// <summary>
		/// Step, direction and floor of the pulsing opacity applied by OnTimerBreathTick while the
		/// window is hidden.
		/// </summary>
		private double opacityDiff = 0.1;
		private bool opacityDesc = true;
		private readonly double minOpacity = 0.3;
		private readonly int totalOpcatyTickCount = 20;

		/// <summary>
		/// Drag start state: cursor in screen pixels, window position in DIP, and the bounds the
		/// window may move within.
		/// </summary>
		private Point mouseDownCursorPos;
		private Point mouseDownWindowLocation;
		private Rect mouseDownBounds;
		private bool fullScreenModeFirst = true;//判断是全屏还是选择区域录制
		private bool hasUserOprate = false;     //判断是否有过用户操作

		/// <summary>
		/// LoadFlip plays in ResetShow, FlipButton while the pointer is over the grid, and FlipTime
		/// after it leaves.
		/// </summary>
		private Storyboard flipTime;
		private Storyboard flipButton;
		private Storyboard loadFlip;

		/// <summary>
		/// Null when DataContext is not a FloatDialogViewModel; most members dereference it without
		/// a check.
		/// </summary>
		private FloatDialogViewModel FloatVM
		{
			get
			{
				return this.DataContext as FloatDialogViewModel;
			}
		}

		public FloatDialog()
		{
			// Must run first so the named resources and any DataContext set by the markup exist
			// before they are read below; the subscription to FloatVM fails if it is null.
			InitializeComponent();
			flipTime = this.FindResource("FlipTime") as Storyboard;
			flipButton = this.FindResource("FlipButton") as Storyboard;
			loadFlip = this.FindResource("LoadFlip") as Storyboard;

			FontFamily = MediaFonts.FontFamilyDefault;

			Loaded += OnLoaded;

			timerRender = new DispatcherTimer();
			timerRender.Interval = TimeSpan.FromMilliseconds(20);
			timerRender.Tick += OnTimerRenderTick;

			timerAutoHide = new DispatcherTimer();
			timerAutoHide.Interval = TimeSpan.FromMilliseconds(1000);
			timerAutoHide.Tick += OnTimerAutoHideTick;
			timerGridEnter = new DispatcherTimer();
			timerGridEnter.Interval = TimeSpan.FromMilliseconds(50);
			timerGridEnter.Tick += OnGridEnterTick;

			// Both sources share one handler, which reacts only to CanAutoHide and CurAudioVolume.
			FloatVM.PropertyChanged += OnFloatVMPropertyChanged;
			UIRecOptions.Instance.PropertyChanged += OnFloatVMPropertyChanged;

			new PopupDragMoveBehavior().Attach(popRecordingStop);

			// Applied when AppSettings.IsWin10 is false; WPF only accepts this before the window
			// is shown, so it stays in the constructor.
			if (!AppSettings.IsWin10)
			{
				this.AllowsTransparency = true;
			}
		}

		bool isHided = false;
		/// <summary>
		/// OnIsHidedChanged runs only on a real change, but the value is pushed to FloatVM.IsHided
		/// on every set.
		/// </summary>
		bool IsHided
		{
			get
			{
				return isHided;
			}
			set
			{
				if (isHided != value)
				{
					isHided = value;
					OnIsHidedChanged();
				}

				FloatVM.IsHided = value;
			}
		}

		/// <summary>
		/// Idle ticks the countdown must exceed before docking starts; a drag sets it to 0, and it
		/// returns to 5 once docking starts or the window is away from every edge.
		/// </summary>
		private int waiteTime = 5;

		private void OnLoaded(object sender, RoutedEventArgs e)
		{
			Topmost = true;
			AddOpacityItems();
			timerAutoHide.Start();
			// The view model gets the window and two callbacks so it can reposition it and reapply
			// display settings; UpdateWindowLocation then runs with them in place.
			FloatVM.FloatDialogWindow = this;
			FloatVM.UpdateWindowLocationToRecRegion = UpdateWindowLocationToRecRegion;
			FloatVM.SetDisplay = SetDisPlay;
			FloatVM.UpdateWindowLocation();
			WindowExt.DisableAltF4(this);
			WindowExt.DisableMaxmizebox(this, true);
			OnLanguageChanged();
			Localization.Localization.LanguageChanged += OnLanguageChanged;
			OptionsDialogViewModel.SaveInfoEvent += OnLanguageChanged;
			AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
			// Captured after the first placement; every expand and drag restores these full sizes.
			initWidth = this.Width;
			initHeight = this.Height;
			SetDisPlay(true);

		}

		/// <summary>
		/// SaveInfoEvent is static, so the handler is detached here to stop it reaching a closed
		/// window.
		/// </summary>
		protected override void OnClosed(EventArgs e)
		{
			base.OnClosed(e);
			OptionsDialogViewModel.SaveInfoEvent -= OnLanguageChanged;
		}

		private void OnFloatVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			switch (e.PropertyName)
			{
				case "CanAutoHide":
					ResetShow();
					break;
				case "CurAudioVolume":
					OnCurAudioVolumeChanged();
					break;
			}
		}


		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
		{
			base.OnPropertyChanged(e);

			if (e.Property.Name == "Visibility" && this.Visibility == Visibility.Visible)
			{
				// Without an owner, toggling Topmost off and on re-asserts the window above other
				// topmost windows when it becomes visible again.
				if (this.Owner == null)
				{
					this.Topmost = false;
					this.Topmost = true;
				}
				// Showing the window restarts the idle countdown and leaves the hidden state.
				ResetShow();
				IsHided = false;
			}
		}

		#region Volumn节目

		/// <summary>
		/// Thread owning spectrum1; its dispatcher is looked up to marshal volume data to it.
		/// </summary>
		Thread spectrum1Thread;
		AudioSpectrum spectrum1;
		private int audioVolumeIndex;
		/// <summary>
		/// Ring of the last ten scaled volume samples; audioVolumeIndex counts every sample ever
		/// added.
		/// </summary>
		private double[] audioVolumes = new double[10];

		/// <summary>
		/// Builds the spectrum on a dedicated STA thread and returns a HostVisual for the caller's
		/// visual tree; the call blocks until the worker has attached the spectrum.
		/// </summary>
		private Visual CreateSpectrumElement1OnWorkerThread()
		{
			// 用来在主线程上返回HostVisual
			HostVisual hostVisual = new HostVisual();

			AutoResetEvent notify = new AutoResetEvent(false);

			// 创建和启动线程，用于hostVisual托管。
			spectrum1Thread = new Thread(() =>
				SpectrumWorker1ThreadProc(hostVisual, notify));
			// WPF visuals need an STA thread, and a background thread does not keep the process
			// alive on exit.
			spectrum1Thread.SetApartmentState(ApartmentState.STA);
			spectrum1Thread.IsBackground = true;
			spectrum1Thread.Start();

			// 返回HostVisual。这时, 线程中
			// hostVisual的HwndSource可能尚未创建。
			// 等待线程完成任务。
			notify.WaitOne();
			return hostVisual;
		}

		/// <summary>
		/// Creates the spectrum on this worker thread, because a visual belongs to the thread that
		/// made it, signals the waiting caller, then runs a dispatcher loop so invokes from
		/// OnCurAudioVolumeChanged can execute.
		/// </summary>
		private void SpectrumWorker1ThreadProc(HostVisual hostVisual, AutoResetEvent notify)
		{
			// (很关键的一步)。 HostVisual将此Visual客户串联到主线程上 (或渲染显示上下文)
			VisualTargetPresentationSource source =
				new VisualTargetPresentationSource(hostVisual);

			// 在后台线程上创建子波谱Visual
			spectrum1 = new AudioSpectrum();
			spectrum1.InitLayout(10, 3);
			// 引用可视化HostVisual Visual
			source.RootVisual = spectrum1;

			// 通知主线程HostVisual已经完成
			notify.Set();

			// 转到消息循环 让后台线程一直持续运作
			System.Windows.Threading.Dispatcher.Run();
		}

		/// <summary>
		/// 当前音量改变时触发
		/// </summary>
		private void OnCurAudioVolumeChanged()
		{
			// Each sample is scaled by 1.7 and stored at index count mod 10, and the sum always
			// divides by 10. A first volume of 0.5 becomes 0.85 and averages 0.085, while ten
			// samples of 0.85 average 0.85.
			double factor = 1.7;
			double vol = UIRecOptions.Instance.CurAudioVolume * factor;

			// 缓存当前10次音量值
			audioVolumes[(audioVolumeIndex++) % 10] = vol;
			// 当前10次音量均值
			double av = 0;
			for (int i = 0; i < audioVolumeIndex && i < 10; i++)
			{
				av += audioVolumes[i] / 10;
			}

			// 在跟线程中调用
			Dispatcher.FromThread(spectrum1Thread)?.Invoke(
				() =>
				{
					// Runs on the spectrum thread; the same average is sent as all three values.
					if (spectrum1.IsVisible)
					{
						double[] volumes = new double[3] { av, av, av };
						spectrum1.SetData(volumes);
					}
				});
		}
		#endregion


		/// <summary>
		/// Hiding drops opacity to 0.7 and points the breathing direction downward; showing
		/// restores the view model's default opacity.
		/// </summary>
		private void OnIsHidedChanged()
		{
			if (IsHided)
			{
				opacityDesc = true;
				FloatVM.Opacity = 0.7;
			}
			else
				FloatVM.Opacity = ViewModels.FloatDialogViewModel.DefaultOpacity;
		}

		/// <summary>
		/// Set by CheckNearBorder to whether the window was last found at the top edge.
		/// </summary>
		private bool isInTop;
		double initWidth, initHeight;
		#region UpdateWindowLocation
		/// <summary>
		/// 根据录制区域位置设置指示窗口的位置
		/// </summary>
		/// <param name="recRect">The rec rect.</param>
		public void UpdateWindowLocationToRecRegion(bool fullScreen, System.Drawing.Rectangle recRect)
		{
			// Width and Height are reset to full size so a collapsed window is placed at its
			// normal size; a zero means the size was not captured yet and is taken now.
			if (initWidth == 0)
			{
				initWidth = this.Width;
			}
			else
			{
				this.Width = initWidth;
			}

			if (initHeight == 0)
			{
				initHeight = this.Height;
			}
			else
			{
				this.Height = initHeight;
			}

			// The screen is chosen by the centre of recRect, still in device pixels; its working
			// area is converted to DIP.
			Drawing.Rectangle workingArea = CoordinateHelper.ToDeviceIndependent(
				ScreenHelper.GetPointInsideScreenWorkingArea(
				new System.Drawing.Point(recRect.Left + recRect.Width / 2, recRect.Top + recRect.Height / 2)));

			fullScreenModeFirst = fullScreen;

			// Full screen: the right edge lands 10 DIP past the working area's right edge and the
			// bottom 24 DIP above its bottom.
			if (fullScreen)
			{
				this.Left = workingArea.Right - this.Width + backImagePadding.Right + 2;
				this.Top = workingArea.Bottom - initHeight + backImagePadding.Top - 32;
			}
			else
			{
				recRect = CoordinateHelper.ToDeviceIndependent(recRect);
				double offset = 4;
				// Right-aligned under the region: with recRect.Right 1000, Width 300 and padding
				// 8, newX = 1000 - 300 + 18 + 4 + 8 - 4 = 726, and newY = recRect.Bottom + 3.
				double newX = recRect.Right - this.Width + 18 + 4 + backImagePadding.Right - offset;
				double newY = recRect.Bottom + offset + 5 - backImagePadding.Top + 2;
				//当出现下边界问题时判断
				if ((newY + this.Height) > workingArea.Bottom)
				{
					// Overflowing the working area's bottom moves the window above the region
					// instead.
					newY = recRect.Top - offset - 5 - this.Height + backImagePadding.Top - 2;
				}
				//边界判断
				if (newY < workingArea.Top)
				{
					// If above the region is off the top too, the window's bottom overhangs the
					// working area's bottom by 8 DIP.
					newY = workingArea.Bottom - this.Height - 5 + backImagePadding.Top + 5;
				}

				this.Left = newX;
				Console.WriteLine("****************************2");
				this.Top = newY;
			}
		}
		#endregion

		/// <summary>
		/// Returns to the shown state: stops docking, clears the idle count and the user-action
		/// flag, removes any margin offset and restarts the one-second countdown.
		/// </summary>
		private void ResetShow()
		{
			loadFlip.Begin();
			timerRender.Stop();
			timerStarted = false;
			autoHideTickCount = 0;
			hasUserOprate = false;
			rootGrid.Margin = new Thickness(0);
			timerAutoHide.Start();
		}

		private void OnTimerRenderTick(object sender, EventArgs e)
		{
			// No docking while dragging or while the context menu is open.
			if (mouseDownMoving || suspendAutoHide)
				return;

			curNearBoard = CheckNearBorder();

			switch (curNearBoard)
			{
				case NearBorder.Top:
					MoveTop();
					break;

				case NearBorder.Left:
					MoveLeft();
					break;
				case NearBorder.Right:
					MoveRight();
					break;

				default:
					// Away from every edge the render timer keeps running, but no animation is in
					// progress.
					waiteTime = 5;
					autoHiding = false;
					break;
			}
		}

		private void OnTimerAutoHideTick(object sender, EventArgs e)
		{
			// Docking starts on the first tick where the count exceeds waiteTime: with 5, on the
			// sixth tick, about six seconds after a reset; after a drag set it to 0, on the next
			// tick.
			autoHideTickCount++;
			if (fullScreenModeFirst && autoHideTickCount <= waiteTime && !hasUserOprate)
			{
				return;
			}

			if (autoHideTickCount > waiteTime && !timerStarted)
			{
				timerRender.Start();
				timerStarted = true;
				waiteTime = 5;
			}
		}

		private void OnTimerBreathTick(object sender, EventArgs e)
		{
			if (IsHided)
			{
				// While hidden, opacity steps by 0.1; from 0.7 it falls until a step lands at or
				// below 0.3, is clamped there and reverses, then climbs to 1 and reverses again.
				double opacity = opacityDesc ? FloatVM.Opacity - opacityDiff : FloatVM.Opacity + opacityDiff;

				if (opacity >= 1)
				{
					FloatVM.Opacity = 1;
					opacityDesc = true;
				}
				else if (opacity <= minOpacity)
				{
					FloatVM.Opacity = minOpacity;
					opacityDesc = false;
				}
				else
				{
					FloatVM.Opacity = opacity;
				}
			}
			else
				FloatVM.Opacity = ViewModels.FloatDialogViewModel.DefaultOpacity;
		}

		protected override void OnMouseEnter(MouseEventArgs e)
		{
			base.OnMouseEnter(e);
		}

		protected override void OnMouseLeave(MouseEventArgs e)
		{
			base.OnMouseLeave(e);
		}

		protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
		{
			base.OnMouseLeftButtonDown(e);
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);

			if (mouseDownMoving)
			{
				// Screen pixels, the same space as mouseDownCursorPos.
				Point mousePoint = this.PointToScreen(e.GetPosition(this));
				// Any real movement leaves the hidden state and restores full size, so a collapsed
				// window is dragged at normal size.
				if (mousePoint.X - mouseDownCursorPos.X != 0 || mousePoint.Y - mouseDownCursorPos.Y != 0)
				{
					IsHided = false;//鼠标移动的时候同时设置状态为未隐藏状态
					rootGrid.Margin = new Thickness(0, 0, 0, 0);
					this.Width = initWidth;
					this.Height = initHeight;
				}

				// The pixel delta is converted to DIP before it is added to the DIP start
				// position.
				double newX = mouseDownWindowLocation.X + CoordinateHelper.ToDeviceIndependent(mousePoint.X - mouseDownCursorPos.X);
				double newY = mouseDownWindowLocation.Y + CoordinateHelper.ToDeviceIndependent(mousePoint.Y - mouseDownCursorPos.Y);

				// The window may overhang the bounds by the padding: with bounds 0 to 1920,
				// padding 8 and initWidth 300, newX stays between -8 and 1628.
				if (newX < mouseDownBounds.Left - backImagePadding.Left)
					newX = mouseDownBounds.Left - backImagePadding.Left;
				else if (newX + initWidth > mouseDownBounds.Right + backImagePadding.Right)
					newX = mouseDownBounds.Right + backImagePadding.Right - initWidth;

				if (newY < mouseDownBounds.Y - backImagePadding.Top)
					newY = mouseDownBounds.Y - backImagePadding.Top;
				else if (newY + initHeight > mouseDownBounds.Bottom + backImagePadding.Bottom)
					newY = mouseDownBounds.Bottom + backImagePadding.Bottom - initHeight;

				if (mousePoint.X - mouseDownCursorPos.X != 0 || mousePoint.Y - mouseDownCursorPos.Y != 0)
				{
					this.Left = newX;
					this.Top = newY;
				}
			}
		}

		protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
		{
			base.OnMouseLeftButtonUp(e);
			// Ends the drag begun in rootGrid_MouseLeftButtonDown and releases the capture taken
			// there.
			mouseDownMoving = false;
			ReleaseMouseCapture();
		}

		private NearBorder CheckNearBorder()
		{
			// Tests right, then top, then left, so a corner counts as the first match. Right needs
			// the right edge within 0.5 DIP of the bound plus padding; top needs Top at or above
			// the screen top, since the padding terms cancel.
			Drawing.Rectangle workingArea = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenBounds(WindowExt.GetHandle(this), false));

			if (this.Left + this.Width >= workingArea.Right + backImagePadding.Right - 0.5)
			{
				isInTop = false;
				return NearBorder.Right;
			}

			if ((this.Top + backImagePadding.Top) <= workingArea.Top + backImagePadding.Top)
			{
				isInTop = true;
				return NearBorder.Top;
			}

			if (this.Left + backImagePadding.Left <= workingArea.Left + 0.5)
			{
				isInTop = false;
				return NearBorder.Left;
			}

			isInTop = false;
			return NearBorder.None;
		}

		private void MoveTop()
		{
			// Hovered, the height grows 200 per tick up to initHeight; otherwise it shrinks 20 per
			// tick to minHeight, so an initHeight of 86 collapses in three ticks (66, 46, 26).
			double offset = 20;
			double height = this.Height;
			if (mouseInWindow)
			{
				height += offset * 10;
				if (height >= initHeight)
					this.Height = initHeight;
				else
					this.Height = height;

				if (this.Height != initHeight)
					autoHiding = true;
				else
					autoHiding = false;
			}
			else
			{
				height += -offset;
				if (height <= minHeight)
					this.Height = minHeight;
				else
					this.Height = height;

				if (this.Height != minHeight)
					autoHiding = true;
				else
					autoHiding = false;
			}

			// The screen is found at the full-size bottom-left point, and Top is pinned to its top
			// minus the padding so the window hugs the edge while its bottom retracts.
			Drawing.Rectangle workingArea = GetScreenBoundsFromIndepentPoint(this.Left, this.Top + initHeight);
			this.Top = workingArea.Top - backImagePadding.Top;
			IsHided = this.Height == minHeight;
		}

		/// <summary>
		/// Same stepping as MoveTop on the width; Left is pinned to the screen's left minus the
		/// padding so the right side retracts. The screen is found at the full-size right edge.
		/// </summary>
		private void MoveLeft()
		{
			double offset = 20;
			double width = this.Width;
			if (mouseInWindow)
			{
				width += offset * 10;
				if (width >= initWidth)
					this.Width = initWidth;
				else
					this.Width = width;

				if (this.Width != initWidth)
					autoHiding = true;
				else
					autoHiding = false;
			}
			else
			{
				width += -offset;
				if (width <= minWidth)
					this.Width = minWidth;
				else
					this.Width = width;

				if (this.Width != minWidth)
					autoHiding = true;
				else
					autoHiding = false;
			}

			Drawing.Rectangle workingArea = GetScreenBoundsFromIndepentPoint(this.Left + initWidth, this.Top + this.Height);
			this.Left = workingArea.Left - backImagePadding.Left;
			IsHided = this.Width == minWidth;
		}

		/// <summary>
		/// Same stepping on the width, but Left is recomputed so the right side stays 8 DIP past
		/// the screen's right edge and the left side retracts.
		/// </summary>
		private void MoveRight()
		{
			double offset = 20;
			double width = this.Width;
			if (mouseInWindow)
			{
				width += offset * 10;
				if (width >= initWidth)
					this.Width = initWidth;
				else
					this.Width = width;

				if (this.Width != initWidth)
					autoHiding = true;
				else
					autoHiding = false;
			}
			else
			{
				width += -offset;
				if (width <= minWidth)
					this.Width = minWidth;
				else
					this.Width = width;

				if (this.Width != minWidth)
					autoHiding = true;
				else
					autoHiding = false;
			}

			Drawing.Rectangle workingArea = GetScreenBoundsFromIndepentPoint(this.Left, this.Top);
			this.Left = workingArea.Right + backImagePadding.Right - this.Width;
			IsHided = this.Width == minWidth;
		}

		/// <summary>
		/// Keeps the full width and slides rootGrid by its left margin: +20 per tick when not
		/// hovered, -200 when hovered, clamped to 0 through Width - minWidth. Once the margin stops
		/// changing it is cleared, the window is resized and Left is set as for a minWidth window.
		/// </summary>
		private void MoveRightByMargin()
		{
			double offset = 20;
			double left = rootGrid.Margin.Left;
			left = mouseInWindow ? left - offset * 10 : left + offset;
			left = left < 0 ? 0 : left > this.Width - minWidth ? this.Width - minWidth : left;
			if (rootGrid.Margin.Left != left)
			{
				this.Width = initWidth;
				autoHiding = true;
				rootGrid.Margin = new Thickness(left, 0, 0, 0);
			}
			else
			{
				autoHiding = false;
				if (mouseInWindow)
					this.Width = initWidth;
				else
					this.Width = minWidth;

				rootGrid.Margin = new Thickness(0, 0, 0, 0);
				Drawing.Rectangle workingArea = GetScreenBoundsFromIndepentPoint(this.Left, this.Top);
				this.Left = workingArea.Right + backImagePadding.Right - minWidth;
			}
			IsHided = this.Width == minWidth;
		}

		/// <summary>
		/// Converts a DIP point to device pixels, truncating to int first, finds the screen bounds
		/// holding it and returns them in DIP.
		/// </summary>
		private Drawing.Rectangle GetScreenBoundsFromIndepentPoint(double x, double y)
		{
			return CoordinateHelper.ToDeviceIndependent(
				ScreenHelper.GetPointInsideScreenBounds(
				new Drawing.Point(CoordinateHelper.ToDeviceDependent((int)x), CoordinateHelper.ToDeviceDependent((int)y))));
		}

		#region FloatDialog 右键菜单相关事件

		/// <summary>
		/// The header truncates the percentage, so 0.75 shows "75%", while Tag keeps the exact
		/// value.
		/// </summary>
		private void AddOpacityItems()
		{
			miOpacity.Items.Clear();
			foreach (double opacity in FloatVM.Opacities)
			{
				var item = new MenuItem();
				item.Header = ((int)(opacity * 100)).ToString() + "%";
				item.Tag = opacity;
				miOpacity.Items.Add(item);
			}
		}

		private void ContextMenu_Opened(object sender, RoutedEventArgs e)
		{
			// Pausing the render tick keeps the window from collapsing under the open menu.
			suspendAutoHide = true;
		}

		private void ContextMenu_Closed(object sender, RoutedEventArgs e)
		{
			suspendAutoHide = false;
		}


		#endregion

		#region 动态更新ToolTip相关

		/// <summary>
		/// Rebuilds each button tooltip in the current language and reloads the gray tooltip style
		/// on every call; the text includes hotkeys, which is why saving options reruns it.
		/// </summary>
		private void OnLanguageChanged()
		{
			ResourceDictionary rd = new ResourceDictionary() { Source = new Uri("pack://application:,,,/Themes/ToolTip.xaml", UriKind.Absolute) };
			Style ToolTipStyle = rd["ToolTipStyleGray"] as Style;

			btnShowMainWindow.ToolTip = new ToolTip() { Content = Localization.Localization.Get("ShowMainPanel"), Style = ToolTipStyle };
			btnScreenshot.ToolTip = new ToolTip() { Content = btnScreenshot.GetButtonTooltipWithHotkey(Localization.Localization.Get("TakeScreenshot"), AppSettings.HotkeyScreenshot), Style = ToolTipStyle };
			btnSpotLight.ToolTip = new ToolTip() { Content = btnSpotLight.GetButtonTooltipWithHotkey(Localization.Localization.Get("SpotLight"), AppSettings.HotkeySpotLight), Style = ToolTipStyle };
			btnEdit.ToolTip = new ToolTip() { Content = btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Painting"), AppSettings.HotkeyRecEdit), Style = ToolTipStyle };
			btnPause.ToolTip = new ToolTip() { Content = btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Pause"), AppSettings.HotkeyRecPauseResume), Style = ToolTipStyle };
			btnResume.ToolTip = new ToolTip() { Content = btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Resume"), AppSettings.HotkeyRecPauseResume), Style = ToolTipStyle };
			btnStop.ToolTip = new ToolTip() { Content = btnEdit.GetButtonTooltipWithHotkey(Localization.Localization.Get("Stop"), AppSettings.HotkeyRecStartStop), Style = ToolTipStyle };
		}

		#endregion

		private void OnAppSettingsPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if (e.PropertyName == "RecDisplay")
			{
				SetDisPlay(true);
			}
		}

		#region 按钮事件

		/// <summary>
		/// Dispatches on the sender's Name, so these strings must match the element names in the
		/// markup; btnShowMainWindow only reports a statistics event here.
		/// </summary>
		private void btnButton_Click(object sender, RoutedEventArgs e)
		{
			Control btn = sender as Control;
			if (btn != null)
			{
				switch (btn.Name)
				{
					case "btnShowMainWindow":
						WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "mainpanel");
						break;
					case "btnRecordingStop":
						Helpers.RecordingStopDialogHelper.Show(Zenvitor.ScreenRecorderPro3.ViewModels.ViewModelLocator.Instance.Float, "Float");
						break;
					case "btnRecordingDisplay":
						BehaviorStatistics.AddNewCount(Models.RecordManager.EmptySecession, "clicks_of_float_display_at_mainpanel", 1);
						WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "window_display");
						Helpers.SetDisplayWindowHelper.Show(Zenvitor.ScreenRecorderPro3.ViewModels.ViewModelLocator.Instance.Float, "Float");
						break;
				}
			}
		}

		private void btnZoomNo_Click(object sender, RoutedEventArgs e)
		{
		}

		#endregion

		/// <summary>
		/// Reached on load, through the view model's SetDisplay callback and on RecDisplay changes.
		/// </summary>
		private void SetDisPlay(bool visibility)
		{
			WindowHelper.IsWindowSetDisplay(WindowExt.GetHandle(this), visibility);
		}

		#region Event
		private void btn_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
		{
			// Over a button the hover clock reads 0, so OnGridEnterTick will not expand; leaving
			// the button restarts it.
			mouseOutsideTime = 0;
		}

		private void btn_MouseLeave(object sender, MouseEventArgs e)
		{
			mouseOutsideTime = GetTimeStamp();
		}

		/// <summary>
		/// Start in ms of the current hover on the grid, or 0 while paused or after the pointer has
		/// left.
		/// </summary>
		private long mouseOutsideTime;
		/// <summary>
		/// Set once a hover has expanded the window, so each hover expands it only once.
		/// </summary>
		private bool hadStretch;
		private void rootGrid_MouseEnter(object sender, MouseEventArgs e)
		{
			// Starts the hover clock and the 50 ms poll, and swaps the idle flip animation for the
			// button animation.
			mouseOutsideTime = GetTimeStamp();
			if (!timerGridEnter.IsEnabled)
				timerGridEnter.Start();


			loadFlip.Stop();
			flipTime.Stop();
			flipButton.Begin();
		}

		private void rootGrid_MouseLeave(object sender, MouseEventArgs e)
		{
			// Clearing the hover state makes the next render ticks collapse the window. If no step
			// is running, docking stops and the countdown restarts, so collapse resumes after the
			// idle wait.
			mouseInWindow = false;
			fullScreenModeFirst = false;
			hadStretch = false;
			mouseOutsideTime = 0;
			if (!autoHiding)
			{
				timerStarted = false;
				Console.WriteLine("*********************timerRender.Stop()");
				timerRender.Stop();
				autoHideTickCount = 0;
			}
			timerGridEnter.Stop();

			flipButton.Stop();
			flipTime.Begin();
		}

		private void OnGridEnterTick(object sender, EventArgs e)
		{
			// Docked at the top, the window expands on the first poll; elsewhere only after the
			// pointer has stayed on the grid, off the buttons, for over 1000 ms.
			if (curNearBoard == NearBorder.Top)
			{
				FloatTouchEnter();
				return;
			}

			if (!hadStretch && mouseOutsideTime != 0 && GetTimeStamp() - mouseOutsideTime > 1000)
			{
				FloatTouchEnter();
			}

		}

		public long GetTimeStamp()
		{
			// Milliseconds since a fixed local reference time; only differences are used.
			return Convert.ToInt64((DateTime.Now - new DateTime(2000, 1, 1, 0, 0, 0, 0)).TotalMilliseconds);
		}

		private void FloatTouchEnter()
		{
			// The Move methods grow the window back on the next render ticks while mouseInWindow
			// is set.
			mouseInWindow = true;
			hadStretch = true;
			IsHided = false;
			if (!timerStarted)
			{
				timerRender.Start();
				timerStarted = true;
			}
		}

		private void rootGrid_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			// Any click counts as user action. A drag starts only when no collapse step is running
			// and the stop popup is closed; waiteTime 0 makes docking resume on the next idle tick
			// after release.
			hasUserOprate = true;
			if (!autoHiding && e.LeftButton == MouseButtonState.Pressed && !popRecordingStop.IsOpen)
			{
				mouseDownMoving = true;
				waiteTime = 0;
				this.mouseDownCursorPos = this.PointToScreen(e.GetPosition(this));
				this.mouseDownWindowLocation = new Point(Left, Top);

				// With one screen the window is confined to that screen's working area; with
				// several, to the bounds GetAllScreenBounds returns.
				Drawing.Rectangle workingArea = ScreenHelper.ScreenCount == 1 ?
					CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenWorkingArea(WindowExt.GetHandle(this))) :
					CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetAllScreenBounds());

				mouseDownBounds = new Rect(workingArea.Left, workingArea.Top, workingArea.Width, workingArea.Height);

				// Capture keeps mouse moves arriving while the cursor is outside the window.
				this.CaptureMouse();
			}
		}
		#endregion
	}
}
