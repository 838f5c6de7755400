/*
 * Holds the state and commands of the single-voice text-to-speech screen: the chosen voice, sound
 * type, speed, volume, loading and preview flags. Changing the sound type, or favoriting a voice,
 * reloads the voice list through UpdateVoiceItems. The preview command cancels any earlier request
 * and synthesizes a truncated clip with GetSpeechResult. It then plays the clip through the shared
 * mediaPlayer with isTry set. That starts the DispatcherTimer, whose Timer_Tick stops playback
 * once the position reaches 10 seconds. AuditionIsPlay is set by the preview path, by per-item
 * listening and by playback end, and is read by the command to decide between previewing and
 * stopping.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight.Command;
using log4net;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel
{
   internal partial class SingleTextToAudioViewModel : TextToAudioViewModelBase
    {

        private RecCloud.WebServer.Model.AITextToVoice.VoicesItem selectedVoiceItem;

        private int selectedSoundTypeIndex = 0;
        private DispatcherTimer timer = new DispatcherTimer();

        /// <summary>
        /// 构造函数
        /// </summary>
        public SingleTextToAudioViewModel()
        {
            // The format argument is 100 when Config.IsChineseRegion is true and 200 otherwise.
            StartConversionBtnTip = string.Format(Zenvitor.LightEditorPro.Localization.LangEx.Get("StartConversionBtnTip2"), Config.IsChineseRegion ? 100 : 200);
            // Only the constructor subscribes this handler, and ResetData removes it, so after a
            // reset a preview is no longer cut off by the timer.
            timer.Tick += Timer_Tick;
        }
        private void Timer_Tick(object sender, EventArgs e)
        {
            // The check reads the playback position on each tick rather than counting time, so a
            // paused preview is not stopped until it passes 10 seconds.
            if(mediaPlayer.Position.TotalSeconds >= 10)
            {
                Stop();
                // 停止定时器
                timer.Stop();
                AuditionIsPlay = false;
            }
        }

        /// <summary>
        /// 选中的语音配音
        /// </summary>
        public RecCloud.WebServer.Model.AITextToVoice.VoicesItem SelectedVoiceItem
        {
            get
            {
                return selectedVoiceItem;
            }
            set
            {
                Set("SelectedVoiceItem", ref selectedVoiceItem, value);
            }
        }


       
        /// <summary>
        /// 语音类型
        /// </summary>
        public int SelectedSoundTypeIndex
        {
            get
            {
                return selectedSoundTypeIndex;
            }
            set
            {


                // The list is reloaded with the new index, so the index must be valid for
                // SoundTypeItems. The returned task is not awaited, so the setter returns before
                // the voices are reloaded.
                Set("SelectedSoundTypeIndex", ref selectedSoundTypeIndex, value);
                //根据类型更新语音列表
                UpdateVoiceItems(SoundTypeItems[SelectedSoundTypeIndex], DetectionCurrentLanguage);

            }
        }

        /// <summary>
        /// 是否正在播放试听
        /// </summary>
        private bool auditionIsPlay = false;
        public bool AuditionIsPlay
        {
            get
            {
                return auditionIsPlay;
            }
            set
            {
                Set("AuditionIsPlay", ref auditionIsPlay, value);
            }
        }

        /// <summary>
        /// 速度调节值
        /// </summary>
        private double speedRegulateValue = 1;
        public double SpeedRegulateValue
        {
            get
            {
                return speedRegulateValue;
            }
            set
            {
                Set("SpeedRegulateValue", ref speedRegulateValue, value);
            }
        }

        /// <summary>
        /// 音量调节值
        /// </summary>
        private int volumeRegulateValue = 100;
        public int VolumeRegulateValue
        {
            get
            {
                return volumeRegulateValue;
            }
            set
            {
                Set("VolumeRegulateValue", ref volumeRegulateValue, value);
            }
        }

        /// <summary>
        /// 收藏配音
        /// </summary>
        private RelayCommand<RecCloud.WebServer.Model.AITextToVoice.VoicesItem> collectIconCheckCommand = null;
        public RelayCommand<RecCloud.WebServer.Model.AITextToVoice.VoicesItem> CollectIconCheckCommand
        {
            get
            {
                // The command is created on first access and reused afterwards.
                return collectIconCheckCommand ?? (collectIconCheckCommand = new RelayCommand<RecCloud.WebServer.Model.AITextToVoice.VoicesItem>(async item =>
                 {
                    
                    // For a user who is not logged in, the item's favorite flag is put back to 0
                    // and a VIP prompt is shown. The request goes ahead only if the user accepts
                    // and is logged in after the refresh.
                    if (!VipInfo.IsLogin)
                    {
                        item.favorite = 0;
                        if (await VipInfo.ShowActiveLimited(Zenvitor.LightEditorPro.Localization.LangEx.Get("PleaseOpenVipToOutput")))
                        {
                            await VipInfo.RefreshActiveInfo();
                            if (!VipInfo.IsLogin)
                                return;
                        }
                        else
                            return;
                    }

                    var collectResult = await AITextToAudioProcess.PostFavorites(1,item.id);
                    // Only a status of 200 with the message "success" reloads the voice list for
                    // the current sound type and detected language, so the favorite marks come
                    // from the server. On any other reply the list is left as it is.
                    if(collectResult.status == 200 && collectResult.message == "success")
                    {
                        await UpdateVoiceItems(SoundTypeItems[SelectedSoundTypeIndex], DetectionCurrentLanguage);
                    }


                }));
            }
        }




        /// <summary>
        /// 是否正在加载
        /// </summary>
        private bool isLoading = false;

        public bool IsLoading
        {
            get
            {
                return isLoading;
            }
            set
            {
                Set("IsLoading", ref isLoading, value);
            }
        }

        private RelayCommand listenToRealityAudioCommand = null;

        public RelayCommand ListenToRealityAudioCommand
        {
            get
            {
                // Each click is logged to analytics and InputText is trimmed first.
                return listenToRealityAudioCommand ?? (listenToRealityAudioCommand = new RelayCommand(async () =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>()
                    {
                        { "mode", "single" },
                        { "event_name", "button_click" },
                        { "button_name", "click_try_listen" },
                        { "page_name", Id },
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);

                    //将InputText两端的空格去除
                    InputText = InputText.Trim();

                    // The command previews only when AuditionIsPlay is already true when it runs.
                    // Otherwise it only stops playback.
                    if (AuditionIsPlay)
                    {
                        try
                        {
                            DateTime currentDateTime = DateTime.Now;
                            string formattedTime = currentDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                            // The title is "reccloud-" followed by the local time in the pattern
                            // yyyy-MM-dd HH:mm:ss.
                            TitleName = "reccloud-" + formattedTime;
                            IsLoading = true;
                            // 取消之前的请求
                            if (speechCancellationTokenSource != null)
                            {
                                // Cancelling and disposing the previous source makes sure an
                                // earlier, slower preview request cannot finish and start playing
                                // over the new one.
                                speechCancellationTokenSource.Cancel();
                                speechCancellationTokenSource.Dispose();
                                speechCancellationTokenSource = null;
                            }

                            // 创建新的取消令牌源
                            speechCancellationTokenSource = new CancellationTokenSource();

                            // 调用统一的处理方法
                            var auditionResult = await   GetSpeechResult(10, speechCancellationTokenSource.Token);
                            // A null data means synthesis failed or the text was rejected. On
                            // success every item's audition flag is cleared so that only this
                            // preview shows as playing, and both the local and main players are
                            // stopped or paused before the clip starts.
                            if (auditionResult.data != null)
                            {
                                foreach (var item in VoicesItems)
                                {
                                    item.ItemAuditionIsPlay = false;
                                }
                                Stop();
                                PlayerVM.PlayerServer?.Pause();

                                AuditionIsPlay = true;
                                // Passing true starts the timer, which limits the clip to 10
                                // seconds; the request was also made with truncation 10.
                                PLay(auditionResult.data.file, true);
                                // A handler is added on every successful preview, so each one
                                // clears AuditionIsPlay when the clip ends.
                                mediaPlayer.MediaEnded += (s,e)=>
                                {
                                    AuditionIsPlay = false;
                                };

                                IsLoading = false;
                            }
                            else
                            {
                                //重置
                                IsLoading = false;
                                // 处理违规内容
                                HandleIllegalContentAsync(auditionResult, CancellationToken.None);
                                // HandleIllegalContentAsync is not awaited. AuditionIsPlay is
                                // cleared so the UI stops showing a preview.
                                AuditionIsPlay = false;
                                return;
                            }



                        }
                        catch (Exception ex)
                        {

                            // Exceptions, including cancellation of this request, are logged. A
                            // WebServerException also has its Data forwarded to analytics.
                            log.Error($"Error in HandleAudioPlaybackAsync: {ex.Message}");

                            if (ex is WebServerException exception)
                            {
                                BehaviorStatistics.RealTimeSetDataNew(exception.Data);
                            }
                        }
                        finally
                        {
                            //重置
                            IsLoading = false;
                        }
                    }
                    else
                    {
                        Stop();
                    }
                }));
               
            }
        }

        /// <summary>
        /// 实现播放试听
        /// </summary>
        /// <param name="url"></param>
        public void PLay(string url, bool isTry = false)
        {
            // Stopping the timer first keeps an earlier preview's limit from cutting off a
            // full-length playback that follows.
            timer.Stop();
            base.PLay(url);
            if (isTry)
            {
                timer.Start();
            }
        }

       

       

        /// <summary>
        /// Called when the multi-voice view navigates back. It resets the preview only while the
        /// player is visible.
        /// </summary>
        internal void RefreshPLlayer()
        {
            if (this.IsPlayerVisibility == Visibility.Visible)
            {
                this.SetPreview(false, 0);
            }
        }

        /// <summary>
        /// Before a voice is heard from the list, the global preview flag is cleared and the item
        /// becomes the selection, marked as playing.
        /// </summary>
        protected override void BeforeListenItem(RecCloud.WebServer.Model.AITextToVoice.VoicesItem item)
        {
            AuditionIsPlay = false;
            SelectedVoiceItem = item;
            SelectedVoiceItem.ItemAuditionIsPlay = true;
        }
    }
}
