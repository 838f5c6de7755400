/*
 * Owns one multi-voice and one single-voice view model and keeps them in step for the
 * text-to-speech function. Passport login changes reset multi-voice in-progress pages when this
 * function is current and always refresh both children's API tokens and free tips. Back navigation
 * from the multi view refreshes the single view's player. Switching to tab 1 resets the single
 * view's preview. NeedCancel and SwitchCancel combine the two children with the main player. Init
 * hands the shared PlayerVM to both children.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Models;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel
{
    class TextToAudioManagerViewModel : VideoOperateViewModel
    {
        public MultiTextToAudioViewModel MultiTextToAudioViewModel { get; set; } = new MultiTextToAudioViewModel();
        public SingleTextToAudioViewModel SingleTextToAudioViewModel { get; set; } = new SingleTextToAudioViewModel();

        private int tabIndex = 0;

        public TextToAudioManagerViewModel()
        {
            // This constructor subscribes to the passport event and to the multi view's back
            // event.
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
            MultiTextToAudioViewModel.OnBack += MultiTextToAudioViewModel_OnBack;
        }

        private void MultiTextToAudioViewModel_OnBack()
        {
            SingleTextToAudioViewModel.RefreshPLlayer();
        }

        private void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
        {
            // The multi view is reset only when this function is the current one and one of its
            // progress, matching or record pages is showing. The tokens and tips are refreshed in
            // every case.
            if (ViewModelLocator.Instance.Main.CurrentFunction == this && (MultiTextToAudioViewModel.IsIntelligentPogressVisibility == Visibility.Visible || MultiTextToAudioViewModel.IntelligentMatchingVisibility == Visibility.Visible || MultiTextToAudioViewModel.TranslationRecordPageVisibility == Visibility.Visible))
            {
                MultiTextToAudioViewModel.ResetData();
            }
            MultiTextToAudioViewModel.RefreshApiToken();
            SingleTextToAudioViewModel.RefreshApiToken();
            MultiTextToAudioViewModel.RefreshFreeTip();
            SingleTextToAudioViewModel.RefreshFreeTip();
        }

        public int TabIndex
        {
            get
            {
                return tabIndex;
            }
            set
            {
                Set("TabIndex", ref tabIndex, value);
                // Only a switch to tab 1 has side effects: a click event is logged and the single
                // view's preview is reset. The first voice is selected, which throws if
                // VoicesItems is empty, and every item's audition flag is cleared. The player is
                // closed but not set to null, and the preview is hidden.
                if(value == 1)
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>()
                    {
                        { "mode", "multi" },
                        { "event_name", "button_click" },
                        { "button_name", "click_mulit_speech" },
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);

                    SingleTextToAudioViewModel.SelectedVoiceItem = SingleTextToAudioViewModel.VoicesItems[0];
                    foreach (var item in SingleTextToAudioViewModel.VoicesItems)
                    {
                        item.ItemAuditionIsPlay = false;
                    }
                    SingleTextToAudioViewModel.mediaPlayer?.Close();
                    SingleTextToAudioViewModel.AuditionIsPlay = false;
                    SingleTextToAudioViewModel.SetPreview(false, 0);
                }
            }
        }

        /// <summary>
        /// Cancel is needed if the active tab's child needs it or the main player is playing.
        /// </summary>
        public override bool NeedCancel => CheckNeedCancel() || this.PlayerVM.PlayerServer.Playing;

        public void Init()
        {
            MultiTextToAudioViewModel.RefreshFreeTip();
            SingleTextToAudioViewModel.RefreshFreeTip();
            MultiTextToAudioViewModel.PlayerVM = PlayerVM;
            // Both children get this view model's PlayerVM, so their preview code pauses the same
            // main player.
            SingleTextToAudioViewModel.PlayerVM = PlayerVM;
        }

        bool CheckNeedCancel()
        {
            // Tab indexes other than 0 and 1 never require a cancel.
            if (TabIndex == 0)
            {
                return SingleTextToAudioViewModel.NeedCancel;
            }
            else if (TabIndex == 1)
            {
                return MultiTextToAudioViewModel.NeedCancel;
            }
            else return false;
        }

        public override void SwitchCancel()
        {
            base.SwitchCancel();
            SingleTextToAudioViewModel.SwitchCancel();
            MultiTextToAudioViewModel.SwitchCancel();
            // Both children are cancelled before the tab returns to 0. Setting 0 skips the reset
            // that setting 1 performs.
            TabIndex = 0;
        }
    }
}
