/*
 * Code-behind for a borderless volume-settings window. On load it takes its view model from
 * DataContext, shows the slider thumbs and enables both device combo boxes when the view model's
 * CollectStrongerVisibility is Collapsed. Pressing the left mouse button anywhere drags the
 * window. The noise-reduction and audio-enhancement check boxes are gated: checking one while
 * RegisterMgr reports unregistered shows a trial warning and then resets the box.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views;

/// <summary>
/// Interaction logic for VolumeSettingDialog.xaml
/// </summary>
public partial class VolumeSettingDialog : Window
{
    VolumeSettingDialogViewModel vm;
    bool chkNoiseReductionRecord = true;
    bool chkAudioStrongerRecord = true;
    public VolumeSettingDialog()
    {
        InitializeComponent();
        FontFamily = MediaFonts.FontFamilyDefault;
        Loaded += OnLoaded;
    }

    void OnLoaded(object sender, RoutedEventArgs e)
    {
        // Null when DataContext is not this view model type; the click handlers still pass vm to
        // the warnings.
        vm = DataContext as VolumeSettingDialogViewModel;
        sliderSystem.ShowThumb();
        sliderMircrophone.ShowThumb();
        if (vm is not null && vm.CollectStrongerVisibility == Visibility.Collapsed)
        {
            SystemComboBox.IsEnabled = true;
            MicComboBox.IsEnabled = true;
        }
    }

    protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
    {
        base.OnMouseLeftButtonDown(e);
        // DragMove requires the left button to be down, so it is called only while it is pressed.
        if (e.ButtonState == MouseButtonState.Pressed)
            DragMove();
    }


    private void chkNoiseReduction_Click(object sender, RoutedEventArgs e)
    {
        if (chkNoiseReductionRecord)
        {
            chkAudioStrongerRecord = false;
        }

        if (chkNoiseReduction.IsChecked == true && !RegisterMgr.IsRegistered)
        {
            // Which trial warning appears depends on App.IsWPS and App.IsEvviria; all three take
            // vm as the owner.
            if (App.IsWPS)
                RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.NoiseCancel, "noise_cancel", vm);
            else if (App.IsEvviria)
                RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.NoiseCancel, "noise_cancel", vm);
            else
                RegisterMgr.WarnTrial(onwerVM: vm);
            // After the warning returns, the box stays checked only if RegisterMgr.IsRegistered is
            // now true.
            chkNoiseReduction.IsChecked = RegisterMgr.IsRegistered;
        }
    }

    private void chkAudioStronger_Click(object sender, RoutedEventArgs e)
    {
        if (chkAudioStrongerRecord)
        {
            chkAudioStrongerRecord = false;
        }

        if (chkAudioStronger.IsChecked == true && !RegisterMgr.IsRegistered)
        {
            if (App.IsWPS)
                RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.AudioAdvanced, "adv_sound", vm);
            else if (App.IsEvviria)
                RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.AudioAdvanced, "adv_sound", vm);
            else
                RegisterMgr.WarnTrial(onwerVM: vm);
            // Resets the audio-enhancement box the same way as the noise-reduction box.
            chkAudioStronger.IsChecked = RegisterMgr.IsRegistered;
        }
    }
}
