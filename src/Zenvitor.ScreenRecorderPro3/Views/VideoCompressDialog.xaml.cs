/*
 * A dialog that lets the user pick high, middle or low quality for compressing a video. On load it
 * takes the view model from DataContext, titles the window with the file name, starts a background
 * estimate of the output size for each quality, and copies the checked radio button into
 * vm.SelectedQuality. The size estimate runs on a pool thread and writes the labels back to the
 * radio buttons' Tag on the UI thread. Each later Checked event keeps SelectedQuality in step with
 * the chosen button.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Utilities;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// VideoCompressDialog.xaml 的交互逻辑
    /// </summary>
    public partial class VideoCompressDialog : Window
    {
        /// <summary>
        /// Null until OnLoaded finds a VideoCompressDialogViewModel; the Checked handler does
        /// nothing while it is null.
        /// </summary>
        private VideoCompressDialogViewModel vm;

		#region 构造方法及生命周期
		/// <summary>
		/// 构造方法
		/// </summary>
		public VideoCompressDialog()
        {
            InitializeComponent();

            this.FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// dialog页面加载
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoCompressDialogViewModel;
            if(vm != null)
            {
                // The title is only the file name taken from vm.FilePath, not the full path.
                this.Title = FileDirectoryHelper.GetFileName(vm.FilePath);

				// 更新界面上显示的大小数值
				CalcQualitySizes();

				// 设置默认的画质
				vm.SelectedQuality = rbtnHighQuality.IsChecked == true ? (int)VideoCompressQuality.High :
                    (rbtnMiddleQuality.IsChecked == true ? (int)VideoCompressQuality.Middle : (int)VideoCompressQuality.Low);
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.ButtonState == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }
        #endregion

        /// <summary>
        /// 画质选项改变
        /// </summary>
        private void rbtnQuality_Checked(object sender, RoutedEventArgs e)
        {
            // Checked events raised before OnLoaded find vm null and are dropped; OnLoaded then
            // reads the checked state directly instead.
            if (vm != null)
            {
                if (sender == rbtnHighQuality)
                {
                    if (rbtnHighQuality.IsChecked == true)
                    {
                        vm.SelectedQuality = (int)VideoCompressQuality.High;
                    }
                }
                else if (sender == rbtnMiddleQuality)
                {
                    if (rbtnMiddleQuality.IsChecked == true)
                    {
                        vm.SelectedQuality = (int)VideoCompressQuality.Middle;
                    }
                }
                else if (sender == rbtnLowQuality)
                {
                    if (rbtnLowQuality.IsChecked == true)
                    {
                        vm.SelectedQuality = (int)VideoCompressQuality.Low;
                    }
                }
            }
        }

        /// <summary>
        /// 计算各个画质转换出来的大小
        /// </summary>
        private void CalcQualitySizes()
        {
            // GetQualitySizes runs on a pool thread so the estimate does not block the dialog;
            // nothing waits for the task.
            Task.Factory.StartNew(() =>
            {
				vm.GetQualitySizes(out long highSize, out long middleSize, out long lowSize);

				// Tag can only be set on the UI thread, so the worker hands the update to the
				// dispatcher and blocks until it has run.
				Application.Current.Dispatcher.Invoke(() =>
                   {
                       // Each label joins the localized quality name with its formatted size in
                       // full-width parentheses.
                       rbtnHighQuality.Tag   = Localization.Localization.Get("CompressQualityHigh") + string.Format("（{0}）", FileSizeFormatter.FormatSizeFromByte(highSize, 1));
                       rbtnMiddleQuality.Tag = Localization.Localization.Get("CompressQualityMiddle") + string.Format("（{0}）", FileSizeFormatter.FormatSizeFromByte(middleSize, 1));
                       rbtnLowQuality.Tag    = Localization.Localization.Get("CompressQualityLow") + string.Format("（{0}）", FileSizeFormatter.FormatSizeFromByte(lowSize, 1));

                   });
               
            });
        }
    }
}
