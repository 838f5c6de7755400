namespace Zenvitor.WPS
{
    /// <summary>
    /// Imported with using static by 012's AiVoiceToTextPage, which reads no member of it.
    /// </summary>
    public static class WPSInfoCollection
    {
    }
}
