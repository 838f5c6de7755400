/*
 * Picks the template for an AIVoiceToTextDetail history entry from its result state.
 */
using System.Windows;
using System.Windows.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Models.AIVoiceToTextModel;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class HistoryItemTemplateSelector:DataTemplateSelector
    {
        public DataTemplate NormalTemplate { get; set; }

        public DataTemplate ErrorTemplate { get; set; }
        public DataTemplate NullTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            var subtitleVoiceItem = item as AIVoiceToTextDetail;
            if (subtitleVoiceItem == null)
            {
                return NullTemplate;
            }
            else
            {
                // State 1 selects NormalTemplate and every other value selects ErrorTemplate; a
                // null item or an item of another type gets NullTemplate.
                return subtitleVoiceItem.AudioToTextItem.state == 1 ? NormalTemplate : ErrorTemplate;
            }
        }
    }
}
