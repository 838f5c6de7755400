using System.Linq;
using System.Threading.Tasks;
using RecCloud.WebServer;
using Xunit;

namespace Zenvitor.LightEditorPro.Tests
{
    /// <summary>
    /// The text-to-speech tool's calls as AITextToVoiceViewModel makes them (its WPF view model
    /// cannot be built here): the languages, styles and voices it loads, a translation of the text,
    /// then the speech task, against the local stand-in server.
    /// </summary>
    public class TextToSpeechTests
    {
        [Fact]
        public async Task ATextIsTranslatedAndSpokenWithTheFirstVoiceOfItsLanguage()
        {
            Assert.NotNull(CloudApiServer.CloudApiServer.Shared);
            RecCloud.WebServer.Helper.HttpHelper.PollInterval = System.TimeSpan.FromMilliseconds(50);
            var process = new AITextToAudioProcess("token");

            var languages = (await process.GetTranslationLanguagesAsync("en")).language_list;
            var styles = await process.GetTranslationSoundTypesAsync("en", "en");
            var voices = await process.GetVoicesAsync(styles.categories[0], "en", "en", "Hello world");
            string translation = await process.ExecuteTranslationProcess("Hello world", languages.Last().language_name);
            var result = await process.ProcessSpeechTask("mp3", 1, 2, translation, "speech", voices.items[0].voice, 100);

            Assert.NotEqual("Hello world", translation);
            Assert.Contains("Hello world", translation);
            Assert.Equal(1, result?.state);
            Assert.True(result.file_size > 0);
        }
    }
}
