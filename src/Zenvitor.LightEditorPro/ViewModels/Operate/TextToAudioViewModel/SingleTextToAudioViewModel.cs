/*
 * Supplies the single-voice overrides of TextToAudioViewModelBase. Before and after conversion it
 * sends analytics events with the current settings and resets playback. After voice or sound-type
 * refreshes it selects the first entry. It also resets the view model and computes deducted
 * points. GetSpeechResult sends the text, or the trial cut text, to
 * AITextToAudioProcess.ProcessSpeechTask. It logs a success or failure event and returns the
 * result as passed through HandleProhibitedWordsResult.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using log4net;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel
{
   internal partial class SingleTextToAudioViewModel : TextToAudioViewModelBase
    {
       #region override

        /// <summary>
        /// Type 0 marks single mode, so the mode entry in the analytics maps below is always
        /// "single".
        /// </summary>
        public override int Type { get => 0; }


        protected override void BeforeConvert()
        {
            // SelectedVoiceItem and SelectedBackgroundMusicItem are read without null checks, so
            // both must be set before conversion. audio_bgm is "local" for a file track, "none"
            // for no music, and the track title otherwise.
            Dictionary<string, string> dic = new Dictionary<string, string>()
            {
                { "mode", Type == 0 ? "single" : "multi" },
                { "event_name", "button_click" },
                { "button_name", "click_start_convert_text_to_speech" },
                { "trans_lang", SelectedCurrentLanguage },
                { "trans_voice", SelectedVoiceItem.voice_tag },
                { "text_count", InputText.Length.ToString() },
                { "voice_volume", VolumeRegulateValue.ToString() },
                { "voice_speed", SpeedRegulateValue.ToString() },
                { "bgm_volume", SelectedBackgroundMusicItem.ItemVolume.ToString() },
                { "audio_bgm", SelectedBackgroundMusicItem.MusicType == RecCloud.WebServer.Model.AITextToVoice.BackgroundMusic.BackgroundMusicType.file ? "local" : SelectedBackgroundMusicItem.MusicType == RecCloud.WebServer.Model.AITextToVoice.BackgroundMusic.BackgroundMusicType.none ? "none" : SelectedBackgroundMusicItem.title },
                { "text", InputText },
                { "page_name", Id },
            };
            BehaviorStatistics.RealTimeSetDataNew(dic);
            AuditionIsPlay = false;
            base.BeforeConvert();
        }

        /// <summary>
        /// Sends the same fields as BeforeConvert under the button name
        /// real_start_convert_text_to_speech. It then hides progress and closes the player before
        /// the base handling runs.
        /// </summary>
        protected override void AfterConvert()
        {
            Dictionary<string, string> dic = new Dictionary<string, string>()
            {
                { "mode", Type == 0 ? "single" : "multi" },
                { "event_name", "button_click" },
                { "button_name", "real_start_convert_text_to_speech" },
                { "trans_lang", SelectedCurrentLanguage },
                { "trans_voice", SelectedVoiceItem.voice_tag },
                { "text_count", InputText.Length.ToString() },
                { "voice_volume", VolumeRegulateValue.ToString() },
                { "voice_speed", SpeedRegulateValue.ToString() },
                { "bgm_volume", SelectedBackgroundMusicItem.ItemVolume.ToString() },
                { "audio_bgm", SelectedBackgroundMusicItem.MusicType == RecCloud.WebServer.Model.AITextToVoice.BackgroundMusic.BackgroundMusicType.file ? "local" : SelectedBackgroundMusicItem.MusicType == RecCloud.WebServer.Model.AITextToVoice.BackgroundMusic.BackgroundMusicType.none ? "none" : SelectedBackgroundMusicItem.title },
                { "text", InputText },
                { "page_name", Id },
            };
            BehaviorStatistics.RealTimeSetDataNew(dic);
            AuditionIsPlay = false;
            IsPogressVisibility = Visibility.Collapsed;
            Stop();
            mediaPlayer?.Close();
            base.AfterConvert();
        }
        /// <summary>
        /// Assumes the refreshed list is not empty; an empty VoicesItems throws here.
        /// </summary>
        protected override void AfterVoiceRefresh()
        {
            // 执行语音刷新成功后的处理逻辑
            SelectedVoiceItem = VoicesItems[0];
        }

        protected override void AfterUpdateSoundTypes()
        {
            base.AfterUpdateSoundTypes();
            // The base call runs first so SoundTypeItems is already updated. Setting index 0 then
            // reloads the voice list through the SelectedSoundTypeIndex setter.
            SelectedSoundTypeIndex = 0;
        }

        public override void ResetData()
        {
            AuditionIsPlay = false;
            Stop();
            mediaPlayer?.Close();
            // mediaPlayer is closed and set to null, and the tick handler is removed. Later code
            // in this class must therefore tolerate a null player, as the ?. calls do.
            mediaPlayer = null;
            timer.Tick -= Timer_Tick;
            base.ResetData();
            InputText = "";
        }

        public override int CalculateDeductionPoints()
        {
            // The text length is divided by the equity price and rounded up. For example, 250
            // characters at a price of 100 gives 2.5, which becomes 3.
            return (int)Math.Ceiling((double)InputText.Length / (double)equity.equity.price);
        }

        /// <summary>
        /// The point result computed at the start is discarded.
        /// </summary>
        protected override async Task<RecCloud.WebServer.Model.AITextToVoice.SpeechResult<SpeechDataBase>> GetSpeechResult(int truncation, CancellationToken token, bool isSingleUser = true)
        {
            //计算积分
            CalculateDeductionPoints();
            string finalText = InputText;
            // A non-empty TrialCutText replaces the full text only when isSingleUser is true.
            if (isSingleUser && !string.IsNullOrEmpty(TrialCutText))
            {
                finalText = TrialCutText;
            }

            // The start time measures the round-trip of the synthesis call, reported as
            // completeDuration in seconds.
            DateTime datetime = DateTime.Now;

            // The request asks for mp3 output with the current speed, volume, voice and background
            // music. It uses the language code of AppSettings.Language and passes the caller's
            // truncation and cancellation token.
            var result = await AITextToAudioProcess.ProcessSpeechTask(
                      "mp3",
                      SpeedRegulateValue,
                      1,
                      finalText,
                      TitleName,
                      SelectedVoiceItem.voice,
                      VolumeRegulateValue,
                      Lang.GetLangCode(AppSettings.Language),
                      SelectedBackgroundMusicItem,
                      truncation, token);
            double duration = (DateTime.Now - datetime).TotalSeconds;

            // Two copies are built from the same fields: data feeds the analytics below, and
            // processedResult, after HandleProhibitedWordsResult, is what callers receive.
            SpeechResult<SpeechDataBase> data = new SpeechResult<SpeechDataBase>
            {
                status = result.status,
                message = result.message,
                data = result.data
            };

            SpeechResult<SpeechDataBase> processedResult = HandleProhibitedWordsResult(new SpeechResult<SpeechDataBase>
            {
                status = result.status,
                message = result.message,
                data = result.data
            });

            // On status 200 the file size is converted from bytes to megabytes with up to two
            // decimals; for example, 1572864 bytes gives "1.5". The time entry is data.duration
            // divided by 1000.
            if (data.status == 200)
            {
                Dictionary<string, string> dicdata = new()
                {
                    { "event_name", $"edit_result" },
                    { "result", "success" },
                    { "mode", "single" },
                    { "func_name", "text-to-speech" },
                    { "text_count", InputText.Length.ToString() },
                    { "filesize", (result.data.file_size / 1024.0 / 1024.0).ToString("0.##") },
                    { "format", result.data.file_extension },
                    { "time", (data.data.duration / 1000).ToString() },
                    { "trans_lang", SelectedCurrentLanguage },
                    { "completeDuration", duration.ToString() },
                };
                BehaviorStatistics.RealTimeSetDataNew(dicdata);
            }
            else
            {
                // Any other status logs a failure whose reason is the server message.
                Dictionary<string, string> dicdata = new()
                {
                    { "event_name", $"edit_result" },
                    { "result", "fail" },
                    { "mode", "single" },
                    { "func_name", "text-to-speech" },
                    { "reason", data.message }
                };
                BehaviorStatistics.RealTimeSetDataNew(dicdata);
            }
            return processedResult;
        }
        #endregion
    }
}
