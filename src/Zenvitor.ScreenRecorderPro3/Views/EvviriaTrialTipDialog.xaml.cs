/*
 * Code-behind for a borderless tip dialog that shows one of several membership or login prompts.
 * When the window loads, it reads the ContentType from its EvviriaTrialTipDialogViewModel
 * DataContext and, through a single switch, sets the title, the second line of text, which buttons
 * are visible and the content margin. The content is applied once, on Loaded, so a DataContext
 * assigned or replaced after that point is not reflected. Pressing the left mouse button anywhere
 * on the window drags it.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class EvviriaTrialTipDialog
    {
        public EvviriaTrialTipDialog()
        {
            InitializeComponent();
            // Assigned after InitializeComponent, so it replaces any FontFamily the XAML set on
            // the window itself.
            FontFamily = MediaFonts.FontFamilyDefault;
            // Content is filled in on Loaded rather than here, so a DataContext set by the caller
            // after construction but before the window is shown is still picked up.
            Loaded += OnLoaded;
        }

        /// <summary>
        /// 窗口出现后的触发
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // A null DataContext or one of another type skips SetContent, so the controls keep
            // their XAML defaults.
            if (DataContext is EvviriaTrialTipDialogViewModel viewmodel)
            {
                SetContent(viewmodel.Content);
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws InvalidOperationException unless the left button is down, which is
            // why the state is checked before calling it.
            if(e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }

        /// <summary>
        /// 设置窗口内容
        /// </summary>
        private void SetContent(EvviriaTrialTipDialogViewModel.ContentType content)
        {
            // The switch has no default, so a value without a case leaves every control as it was.
            // Each case sets the title, text2, both button visibilities and gridContent's margin,
            // so the state of one case never carries over into another.
            switch (content)
            {
                case EvviriaTrialTipDialogViewModel.ContentType.NeedLogin:
                    //需要先登录
                    tbTitle.Text = App.IsEvviria ? "请先登录后再进行录制操作" : "录屏功能需要登录账号后使用";
                    text2.Text = "";
                    btnLogin.Visibility = Visibility.Visible;
                    // This is a chained assignment: btnTry is collapsed first, then btnGetVip
                    // receives the same value. Only btnLogin remains visible, and the empty text2
                    // goes with a top margin of 32 instead of 16.
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Collapsed;
                    // NeedLogin does not set btnTry.Tag, because btnTry is collapsed in this
                    // state.
                    gridContent.Margin = new Thickness(10, 32, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.Record:
                    tbTitle.Text = "当前仅可录制3分钟音视频，且视频有水印";
                    text2.Text = "* 开通会员享无限时长、无水印、视频编辑等特权";
                    // Record is the only member prompt whose btnTry.Tag differs from the shared
                    // "我知道了" string used by the remaining cases.
                    btnTry.Tag = "录制3分钟";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.FinishRecord:
                    tbTitle.Text = "录制完成！";
                    text2.Text = "* 开通会员享无限时长、无水印、视频自由编辑等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.NoiseCancel:
                    tbTitle.Text = "音频降噪为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、无水印、视频编辑、音频加强等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.AudioAdvanced:
                    tbTitle.Text = "音频加强为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、无水印、视频编辑、音频降噪等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.Camera:
                    tbTitle.Text = "摄像头录制为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、无水印、视频编辑、音频降噪等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.EditSave:
                    tbTitle.Text = "视频编辑为会员尊享功能";
                    text2.Text = "* 开通会员享视频编辑导出、无限时长、无水印等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                // Compression and ScheduledTask share the same second line and differ only in the
                // title.
                case EvviriaTrialTipDialogViewModel.ContentType.Compression:
                    tbTitle.Text = "压缩为会员尊享功能";
                    text2.Text = "另享无限录制时长、无水印、自由编辑视频、音频加强、音频降噪等";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
                case EvviriaTrialTipDialogViewModel.ContentType.ScheduledTask:
                    tbTitle.Text = "计划任务为会员尊享功能";
                    text2.Text = "另享无限录制时长、无水印、自由编辑视频、音频加强、音频降噪等";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    break;
            }
        }

        /// <summary>
        /// 获取会员按钮的点击
        /// </summary>
        private void btnGetVip_Click(object sender, RoutedEventArgs e)
        {

        }
    }
}
