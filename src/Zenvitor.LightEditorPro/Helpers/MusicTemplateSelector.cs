/*
 * Chooses a WPF data template for a background music entry from its MusicType and, for uploaded
 * music, from whether a file URL is present.
 */
using System.Windows;
using System.Windows.Controls;
using RecCloud.WebServer.Model.AITextToVoice;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class MusicTemplateSelector : DataTemplateSelector
    {
        public DataTemplate UploadTemplate { get; set; }

        public DataTemplate NoMusicTemplate { get; set; }

        public DataTemplate AvailableMusicTemplate { get; set; }

        public DataTemplate HasMusicFileTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            var backgroundMusic = item as BackgroundMusic;
            // Items that are not BackgroundMusic, null included, get no template.
            if (backgroundMusic == null) return null;
            switch (backgroundMusic.MusicType)
            {
                case BackgroundMusic.BackgroundMusicType.UploadMusic:
                    // An upload entry with a null or empty url shows the upload template; once a
                    // url is set, it shows the file template.
                    return string.IsNullOrEmpty(backgroundMusic.url) ? UploadTemplate : HasMusicFileTemplate;
                case BackgroundMusic.BackgroundMusicType.NoMusic:
                    return NoMusicTemplate;
                case BackgroundMusic.BackgroundMusicType.AvailableMusic:
                    return AvailableMusicTemplate;
            }

            // MusicType values other than the three handled above also get null.
            return null;
        }
    }
}
