/*
 * Chooses which DataTemplate renders a view model by testing the item's runtime type against a
 * fixed chain of checks. Each template comes from a settable property, so whoever declares the
 * selector supplies them. An unset property makes the method return null for that type.
 */
using Newtonsoft.Json.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Helpers
{
    using System.Runtime.ConstrainedExecution;
    using ViewModels;

    public class FunctionTemplateSelector : DataTemplateSelector
    {
        public DataTemplate VideoClipTemplate { get; set; }

        public DataTemplate VideoToGifTemplate { get; set; }

        public DataTemplate VideoMergeTemplate { get; set; }
        public DataTemplate VideoSplitTemplate { get; set; }

        public DataTemplate VideoToRemoveWatermarkTemplate { get; set; }

        public DataTemplate AudioExtractTemplate { get; set; }

        public DataTemplate VideoAISubtitleTemplate { get; set; }
        public DataTemplate VoiceToTextTemplate { get; set; }
        public DataTemplate VideoConvertTemplate { get; set; }
        public DataTemplate VideoCompressTemplate { get; set; }

        public DataTemplate AITextToVoiceTemplate { get; set; }

        /// <summary>
        /// Fallback template for items that no branch matches, including null.
        /// </summary>
        public DataTemplate DefalultTemplate { get; set; }
        public DataTemplate HomeTemplate { get; set; }

        public DataTemplate VideoTranslateTemplate { get; set; }
        
        public DataTemplate ChatVideoTemplate { get; set; }
        
        public DataTemplate AITranslateTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // A VideoOperateViewModel flagged IsHome gets the home template before any other
            // check; with IsHome false, it falls through to the type chain like any other item.
            if (item is VideoOperateViewModel)
            {
                if ((item as VideoOperateViewModel).IsHome)
                {
                    return HomeTemplate;
                }
            }
            // The first matching "is" test wins, so if one of these view model types derives from
            // a type listed later, the later template is never reached for it.
            if (item is VideoClipViewModel)
            {
                return VideoClipTemplate;
            }
            else if (item is VideoMergeViewModel)
            {
                return VideoMergeTemplate;
            }
            else if (item is VideoToRemoveWatermarkViewModel)
            {
                return VideoToRemoveWatermarkTemplate;
            }
            else if (item is AudioExtractViewModel)
            {
                return AudioExtractTemplate;
            }else if (item is VideoToGifViewModel)
            {
                return VideoToGifTemplate;
            }
            else if (item is VideoSplitViewModel)
            {
                return VideoSplitTemplate;
            }
            else if (item is VideoAISubtitleViewModel)
            {
                return VideoAISubtitleTemplate;
            }
            else if (item is AIVoiceToTextViewModel)
            {
                return VoiceToTextTemplate;
            } else if (item is VideoConvertViewModel)
            {
                return VideoConvertTemplate;
            } else if (item is VideoCompressViewModel)
            {
                return VideoCompressTemplate;
            }
            else if (item is ViewModels.Operate.TextToAudioViewModel.TextToAudioManagerViewModel)
            {
                return AITextToVoiceTemplate;
            }
            else if (item is VideoTranslateViewModel)
            {
                return VideoTranslateTemplate;
            }
            else if (item is ViewModels.Operate.ChatVideoViewModels.ChatVideoViewModel)
            {
                return ChatVideoTemplate;
            }
            else if (item is AITranslateViewModel)
            {
                return AITranslateTemplate;
            }
            return DefalultTemplate;
        }
    }
}
