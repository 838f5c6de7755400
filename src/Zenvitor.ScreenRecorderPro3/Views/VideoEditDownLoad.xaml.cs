/*
 * A window that shows a logo and mirrors its view model's progress onto the taskbar button,
 * closing when the view model raises Close. Changing DataContext moves the PropertyChanged and
 * Close subscriptions from the old view model to the new one. A minimize button sends the window
 * to the taskbar.
 */
using System;
using System.Windows;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using log4net;
using Microsoft.WindowsAPICodePack.Taskbar;

namespace Zenvitor.ScreenRecorderPro3.Views
{
	public partial class VideoEditDownLoad : Window
	{
		/// <summary>
		/// Static, so the 2x or normal logo is chosen once from DpiHelper.Scaled when the type is
		/// first used and is shared by every instance.
		/// </summary>
		private static readonly ImageSource logoImageSource = DpiHelper.Scaled
				? ImageResFileHelper.GetPngImage("screenRecorder3LogoAbout2x", true)
				: ImageResFileHelper.GetPngImage("screenRecorder3LogoAbout", true);

		private VideoEditDownLoadViewModel VM
		{
			get
			{
				return this.DataContext as VideoEditDownLoadViewModel;
			}
		}

		private TaskbarManager windowsTaskbar = TaskbarManager.Instance;

		public VideoEditDownLoad()
		{
			InitializeComponent();
			// CenterOwner centres on Owner, which must be set before the window is shown; without
			// an owner, WPF places it manually.
			this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
			this.logoImage.Source = logoImageSource;

			this.DataContextChanged += OnDataContextChanged;
		}

		private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			var oldVM = e.OldValue as VideoEditDownLoadViewModel;
			if (oldVM != null)
			{
				oldVM.PropertyChanged -= OnVMPropertyChanged;
				// Detaching Close keeps an old view model from closing this window.
				oldVM.Close -= this.Close;
			}

			var newVM = e.NewValue as VideoEditDownLoadViewModel;
			if (newVM != null)
			{
				newVM.PropertyChanged += OnVMPropertyChanged;
				// The view model's Close event calls Window.Close directly, with no handler of its
				// own.
				newVM.Close += this.Close;
			}
		}

		private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			ControlExt.SafeInvokeCallback(this, () =>
			 {
				 var vm = this.VM;
				 if (e.PropertyName == nameof(VideoEditDownLoadViewModel.Progress))
				 {
					 if (vm.HostWindowHandle != IntPtr.Zero)
					 {
						 // As with the compressing view, Progress is shown out of 100 and is
						 // skipped while the host handle is zero.
						 windowsTaskbar.SetProgressValue((int)vm.Progress, 100, vm.HostWindowHandle);
					 }
				 }
			 });
		}

		private void btnMin_Click(object sender, RoutedEventArgs e)
		{
			this.WindowState = WindowState.Minimized;
		}
	}
}
