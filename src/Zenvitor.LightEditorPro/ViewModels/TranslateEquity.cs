/*
 * Holds the signed-in user's translation allowances and the prices and tip texts derived from them
 * for binding. RefreshEquity fetches the equity data from the translation server and resets the
 * derived display values. It then fills them from whichever of the free-translation,
 * single-sentence translation and audio-merge sections are present. Duration must be set before
 * the refresh, because it feeds the audio-merge price. Server failures are caught inside the
 * refresh, so callers see no exception.
 */
using System;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using Zenvitor.LightEditorPro.Localization;
using log4net;
using Zenvitor.CommUtilities.Native.Passport;


namespace Zenvitor.LightEditorPro.ViewModels
{
    public class TranslateEquity : ViewModelBase
    {

        public readonly ILog log = LogManager.GetLogger(typeof(TranslateEquity));

        /// <summary>
        /// Replaced as a whole by each successful RefreshEquity. It starts as an empty instance, so
        /// bindings have a non-null object before the first fetch.
        /// </summary>
        public TranslationEquityData EquityData { get;set; }

        /// <summary>
        /// Length used to price audio merging in RefreshEquity, counted in started blocks of 60.
        /// </summary>
        public double Duration { get; set; }

        private bool showTranslateTip = false;

        public bool ShowTranslateTip
        {
            get { return showTranslateTip; }
            set { Set(ref showTranslateTip, value); }
        }

        private string translateTip = "";

        public string TranslateTip
        {
            get { return translateTip; }
            set { Set(ref translateTip, value); }
        }

        private int perTranslatePrice = 0;

        public int PerTranslatePrice
        {
            get { return perTranslatePrice; }
            set { Set(ref perTranslatePrice, value); }
        }

        private string singleTranslateTip = "";
        public string SingleTranslateTip
        {
            get { return singleTranslateTip; }
            set { Set(ref singleTranslateTip, value); }
        }

        private string singleTranslate2Tip = "";
        public string SingleTranslate2Tip
        {
            get { return singleTranslate2Tip; }
            set { Set(ref singleTranslate2Tip, value); }
        }

        private bool canSingleTranslate = false;
        public bool CanSingleTranslate
        {
            get { return canSingleTranslate; }
            set { Set(ref canSingleTranslate, value); }
        }

        /// <summary>
        /// Plain property without change notification. It holds limit minus used for
        /// single-sentence translation, and it goes negative when used exceeds limit.
        /// </summary>
        public int SingleTranslateRemainTime { get; set; }

        private int totalPartialAudioPrice = 0;
        public int TotalPartialAudioPrice
        {
            get { return totalPartialAudioPrice; }
            set { Set(ref totalPartialAudioPrice, value); }
        }

        private bool retryConverting = false;
        public bool RetryConverting
        {
            get { return retryConverting; }
            set { Set(ref retryConverting, value); }
        }

        private string addEquityTip = "";
        public string AddEquityTip
        {
            get { return addEquityTip; }
            set { Set(ref addEquityTip, value); }
        }

        private string adjustVoiceTip = "";
        public string AdjustVoiceTip
        {
            get { return adjustVoiceTip; }
            set { Set(ref adjustVoiceTip, value); }
        }

        public TranslateEquity()
        {
            EquityData = new TranslationEquityData();
        }

        /// <summary>
        /// With an empty ApiToken nothing is fetched, and all displayed values stay as they were. A
        /// non-empty taskId selects the task-specific server overload. Otherwise the general
        /// overload is called with only speakerIdentification.
        /// </summary>
        public async Task RefreshEquity(string taskId = "", int speakerIdentification = 0, bool isFixedPrice = false)
        {
            try
            {
                if (Passport.Instance.ApiToken != "")
                {
                    if (taskId == "")
                    {
                        EquityData = await VideoTranslateServer.GetVideoTranslateEquity(speakerIdentification, Passport.Instance.ApiToken);
                    }
                    else
                    {
                        EquityData = await VideoTranslateServer.GetVideoTranslateEquity(taskId, speakerIdentification,
                           Passport.Instance.ApiToken);
                    }

                    // The reset comes after the fetch, so if the fetch throws, the previous
                    // EquityData and tips are kept. TotalPartialAudioPrice is not reset here and
                    // keeps its earlier value when merge_audio_equity is absent.
                    TranslateTip = "";
                    ShowTranslateTip = false;
                    // Both the price and AddEquityTip fall back to 0 when EquityData or its
                    // translation_equity is null. limit_duration is divided by 60 before
                    // formatting, so 600 gives 10.
                    PerTranslatePrice = EquityData?.translation_equity?.price ?? 0;
                    AddEquityTip = string.Format(LangEx.Get("AudioeEuity2"), (EquityData?.translation_equity?.limit_duration ?? 0) / 60);
                    SingleTranslateRemainTime = 0;
                    CanSingleTranslate = false;
                    SingleTranslateTip = "";
                    SingleTranslate2Tip = "";
                    AdjustVoiceTip = "";
                    // The tips and allowances below are filled only for a logged-in user.
                    // Otherwise they stay at the values just reset.
                    if (Passport.Instance.IsLogin)
                    {
                        if (EquityData != null)
                        {
                            if (EquityData.translation_equity != null)
                            {
                                var leftFreeEquity = EquityData.translation_equity.limit - EquityData.translation_equity.used;
                                // The free-conversion tip shows only while free uses remain; limit
                                // 3 and used 3 keep it hidden.
                                if (leftFreeEquity > 0)
                                {
                                    TranslateTip = string.Format(LangEx.Get("FirstFreeConvertTip"), EquityData.translation_equity.limit_duration / 60);
                                    ShowTranslateTip = true;
                                }
                                
                            }
                            
                            //免费单句翻译
                            if(EquityData.copy_writing_translation_equity!=null)
                            {
                                // With limit 5 and used 2 the remainder is 3, which enables single
                                // translation. The first tip shows this remainder and the second
                                // tip shows the full limit.
                                SingleTranslateRemainTime = EquityData.copy_writing_translation_equity.limit - EquityData.copy_writing_translation_equity.used;
                                CanSingleTranslate = SingleTranslateRemainTime > 0;
                                SingleTranslateTip = string.Format(LangEx.Get("RepeatSingleTranslateTip"), SingleTranslateRemainTime);
                                SingleTranslate2Tip = string.Format(LangEx.Get("RepeatSingleTranslate2Tip"), EquityData?.copy_writing_translation_equity?.limit??0);
                            }

                            
                            //单句调音
                            if (EquityData.merge_audio_equity != null)
                            {
                                // While free merges are left, the price is 0. Otherwise it is
                                // price times the number of started 60-unit blocks of Duration.
                                // Duration 125 gives Ceiling(2.08) = 3 blocks, so price 10 yields
                                // 30.
                                if (EquityData.merge_audio_equity.limit - EquityData.merge_audio_equity.used > 0)
                                {
                                    TotalPartialAudioPrice = 0;
                                }
                                else
                                {
                                    TotalPartialAudioPrice = (int)Math.Ceiling(Duration / 60) * EquityData.merge_audio_equity.price;
                                }

                                AdjustVoiceTip = string.Format(LangEx.Get("AdjustVoiceTip"), EquityData.merge_audio_equity.price);
                            }
                            
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Only a WebServerException is logged, and its Data is passed to statistics. Any
                // other exception is swallowed without a trace.
                if (e is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(e.Data);
                    log.Error("RefreshEquity error", e);
                }
            }
            
        }
    }
}
