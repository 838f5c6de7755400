/*
 * Shows an upgrade or login prompt whose wording, buttons and spacing depend on the ContentType of
 * the WpsTrialTipDialogViewModel used as DataContext. On Loaded the view model is stored in vm,
 * and SetContent fills the controls and, for most cases, submits a show event tagged with that
 * case. The two button handlers later read vm.Content again and submit a click event plus a button
 * name with the same tag. Compression and ScheduledTask send no show event and have no case in
 * either click handler, so for them only the text and buttons change. The dialog can be dragged
 * with the left mouse button.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.WPS;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// WpsTrialTipDialog.xaml 的交互逻辑
    /// </summary>
    public partial class WpsTrialTipDialog
    {
        /// <summary>
        /// Set only in OnLoaded. The click handlers read vm.Content, so they rely on Loaded having
        /// run with this view model as DataContext.
        /// </summary>
        private WpsTrialTipDialogViewModel vm;


        public WpsTrialTipDialog()
        {
            InitializeComponent();
            // Applies the app's default font family from MediaFonts to the whole dialog.
            FontFamily = MediaFonts.FontFamilyDefault;

            // DataContext is read in Loaded, not here, so a view model assigned after construction
            // but before the dialog loads is still picked up.
            this.Loaded += OnLoaded;

        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The as-cast yields null for any other DataContext; in that case vm stays null and
            // the XAML defaults remain.
            vm = DataContext as WpsTrialTipDialogViewModel;
            if (vm != null)
            {
                SetContent(vm.Content);
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws InvalidOperationException when the left button is not down, so the
            // button state is checked first.
            if (e.LeftButton == MouseButtonState.Pressed)
                this.DragMove();

        }

        /// <summary>
        /// Each case sets the title, the secondary line, which of btnLogin or btnGetVip/btnTry are
        /// visible, and the margins of gridContent. Values not listed in the switch leave the
        /// controls as they were.
        /// </summary>
        private void SetContent(WpsTrialTipDialogViewModel.ContentType content)
        {
            switch (content)
            {
                // Login-only layout: the title says recording needs an account login and text2 is
                // emptied. Only btnLogin shows, and the top margin is 32 instead of the 16 used by
                // every other case.
                case WpsTrialTipDialogViewModel.ContentType.NeedLogin:
                    tbTitle.Text = "录屏功能需要登录账号后使用";
                    text2.Text = "";
                    btnLogin.Visibility = Visibility.Visible;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Collapsed;
                    gridContent.Margin = new Thickness(10, 32, 10, 16);
                    break;
                case WpsTrialTipDialogViewModel.ContentType.Record:
                    tbTitle.Text = "当前仅可录制2分钟视频";
                    text2.Text = "* 开通会员享无限时长、视频编辑等特权";
                    btnTry.Tag = "录制2分钟";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    // The show event is sent as soon as the content is applied, tagged pre_tips.
                    // Both click handlers reuse that tag for this case, so show and click records
                    // can be matched.
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "pre_tips");
                    break;
                // Shown after a trial recording ends and tagged post_tips. The cases below it
                // differ from it only in wording and in the tag they send.
                case WpsTrialTipDialogViewModel.ContentType.FinishRecord:
                    tbTitle.Text = "录制结束，时长2分钟";
                    text2.Text = "* 开通会员享无限时长、视频自由编辑等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);
                    
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "post_tips");
                    break;
                // NoiseCancel, AudioAdvanced, Camera and EditSave each name a members-only feature
                // in the title. They send a show event with their own tag: noise_cancel,
                // adv_sound, camera and edit respectively.
                case WpsTrialTipDialogViewModel.ContentType.NoiseCancel:
                    tbTitle.Text = "音频降噪为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、视频编辑、音频加强等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "noise_cancel");
                    break;
                case WpsTrialTipDialogViewModel.ContentType.AudioAdvanced:
                    tbTitle.Text = "音频加强为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、视频编辑、音频降噪等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "adv_sound");
                    break;
                case WpsTrialTipDialogViewModel.ContentType.Camera:
                    tbTitle.Text = "摄像头录制为会员尊享功能";
                    text2.Text = "* 开通会员享无限时长、视频编辑、音频降噪等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "camera");
                    break;
                case WpsTrialTipDialogViewModel.ContentType.EditSave:
                    tbTitle.Text = "视频编辑为会员尊享功能";
                    text2.Text = "* 开通会员享视频编辑导出、无限时长等特权";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_purchase, WpsSendKey.show, "edit");
                    break;
                // Compression and ScheduledTask use the same member layout as the cases above but
                // submit no show event.
                case WpsTrialTipDialogViewModel.ContentType.Compression:
                    tbTitle.Text = "压缩为会员尊享功能";
                    text2.Text = "另享无限录制时长、自由编辑视频、音频加强、音频降噪等";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    break;
                case WpsTrialTipDialogViewModel.ContentType.ScheduledTask:
                    tbTitle.Text = "计划任务为会员尊享功能";
                    text2.Text = "另享无限录制时长、自由编辑视频、音频加强、音频降噪等";
                    btnTry.Tag = "我知道了";
                    btnLogin.Visibility = Visibility.Collapsed;
                    btnGetVip.Visibility = btnTry.Visibility = Visibility.Visible;
                    gridContent.Margin = new Thickness(10, 16, 10, 16);

                    break;

                // Any other ContentType value changes nothing.
                default:
                    break;
            }
        }

        /// <summary>
        /// Sends one batch with a click record carrying the case tag, followed by button_name
        /// purchase. NeedLogin, Compression and ScheduledTask match no case and send nothing.
        /// </summary>
        private void btnGetVip_Click(object sender, RoutedEventArgs e)
        {
            switch (vm.Content)
            {
                case WpsTrialTipDialogViewModel.ContentType.Record:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "pre_tips"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.FinishRecord:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "post_tips"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.NoiseCancel:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "noise_cancel"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.AudioAdvanced:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "adv_sound"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.Camera:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "camera"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.EditSave:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "edit"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "purchase"),
                    });
                    break;
                    
            }
        }

        /// <summary>
        /// Uses the same tags as btnGetVip_Click. button_name is 2mins for Record, where btnTry
        /// starts the trial, and cancel for every other handled case.
        /// </summary>
        private void btnTry_Click(object sender, RoutedEventArgs e)
        {
            switch (vm.Content)
            {
                case WpsTrialTipDialogViewModel.ContentType.Record:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "pre_tips"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "2mins"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.FinishRecord:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "post_tips"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "cancel"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.NoiseCancel:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "noise_cancel"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "cancel"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.AudioAdvanced:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "adv_sound"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "cancel"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.Camera:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "camera"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "cancel"),
                    });
                    break;
                case WpsTrialTipDialogViewModel.ContentType.EditSave:
                    WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                    {
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.click, "edit"),
                        new WpsSendData(WPSSendEvent.apowerrec_purchase, WpsSendKey.button_name, "cancel"),
                    });
                    break;
            }
        }
    }
}
