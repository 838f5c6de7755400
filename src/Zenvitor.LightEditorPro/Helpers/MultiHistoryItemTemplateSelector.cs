/*
 * Chooses a WPF data template for a history list item based on whether the item has a URL.
 */
using RecCloud.WebServer.Model.AITextToVoice;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class MultiHistoryItemTemplateSelector : DataTemplateSelector
    {
        public DataTemplate UrlTemplate { get; set; }
        public DataTemplate NoUrlTemplate { get; set; }
        public DataTemplate NullTemplate { get; set; }
        public DataTemplate LoadingTemplate { get; set; }


        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            var tVoiceDataType = item as ItemHistoryData;
            if (tVoiceDataType == null) return NullTemplate;
            // Anything that is not an ItemHistoryData, null included, gets NullTemplate; only an
            // empty url selects NoUrlTemplate, so a null url still gets UrlTemplate.
            return tVoiceDataType.url == "" ? NoUrlTemplate : UrlTemplate;
        }
    }
}
