namespace Zenvitor.Utils.VideoConverter.Language
{
    /// <summary>
    /// Fixed texts of the log messages.
    /// </summary>
    public class Language
    {
        public static Language Lang { get; } = new Language();

        public LanguageContent Content { get; } = new LanguageContent();
    }

    public class LanguageContent
    {
        public string UnhandledEx => "Unhandled exception in ";
    }
}
