/*
 * Extends a timed subtitle with text-to-speech settings: speaker, voice, volume, rate, locale, a
 * selected voice item, and input-length state for an editor. Observable properties notify through
 * Set, while Speaker and MaxTipInputLength are plain fields with no notifications. The
 * RaisePropertyChanged override keeps InputingLength in step with Text whenever a Text change is
 * raised.
 */
using Zenvitor.LightEditorPro.Helpers;
using GalaSoft.MvvmLight;
using Zenvitor.Media.Editing.Model;
using RecCloud.WebServer.Model.AITextToVoice;

namespace Zenvitor.LightEditorPro.Models
{
    public class VoiceSubtitleInfo : SubtitleInfo
    {
        /// <summary>
        /// A public field rather than a property, so assigning it raises no change notification.
        /// </summary>
        public string Speaker = "";
        public string Voice { get; set; } = "";
        /// <summary>
        /// Defaults are full volume 100 and normal rate 1, which also apply when the three-argument
        /// constructor is used.
        /// </summary>
        public double Volume { get; set; } = 100;
        public double Rate { get; set; } = 1;
        public string LanguageLocalCode { get; set; } = "";
        public string Uuid { get; set; } = "";
        public int SoundTypeIndex { get; set; } = 0;

        private bool hasSpeaker;
        public bool HasSpeaker
        {
            get { return hasSpeaker; }
            set { Set(ref hasSpeaker, value); }
        }

        private VoicesItem voicesItem;
        public VoicesItem VoicesItem
        {
            get { return voicesItem; }
            set { Set(ref voicesItem, value); }
        }

        private string speakerTitle;
        public string SpeakerTitle
        {
            get { return speakerTitle; }
            set
            {
                Set(ref speakerTitle, value);
            }
        }

        private bool isLight;
        public bool IsLight
        {
            get { return isLight; }
            set { Set(ref isLight, value); }
        }

        /// <summary>
        /// MaxInputLength notifies on change, unlike the plain MaxTipInputLength field that
        /// follows, although both start at 500.
        /// </summary>
        private int maxInputLength = 500;
        public int MaxInputLength
        {
            get { return maxInputLength; }
            set { Set(ref maxInputLength, value); }
        }
        public int MaxTipInputLength = 500;

        private int inputingLength;
        public int InputingLength
        {
            get { return inputingLength; }
            set
            {
                Set(ref inputingLength, value);
            }
        }

        private string inputTip = "";
        public string InputTip
        {
            get
            {
                return inputTip;
            }
            set
            {
                Set(ref inputTip, value);
            }
        }

        public VoiceSubtitleInfo(long beginTime, long endTime, string text) : base(beginTime, endTime, text)
        {
        }

        /// <summary>
        /// Chains to the basic constructor first, then assigns the speech settings. Uuid,
        /// SoundTypeIndex and the observable flags keep their defaults.
        /// </summary>
        public VoiceSubtitleInfo(long beginTime, long endTime, string text, string speaker, string voice, double volume, double rate, string languageLocalCode) : this(beginTime, endTime, text)
        {
            Speaker = speaker;
            Voice = voice;
            Volume = volume;
            Rate = rate;
            LanguageLocalCode = languageLocalCode;
        }

        /// <summary>
        /// After the base notification, a raised Text change recomputes InputingLength from
        /// Text.Length; for example, "hello" gives 5. Setting InputingLength raises its own
        /// notification, which passes through without matching, so the recursion stops there.
        /// </summary>
        public override void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            switch(propertyName)
            {
                case "Text":
                    InputingLength = Text.Length;
                    break;
            }
        }
    }
}
