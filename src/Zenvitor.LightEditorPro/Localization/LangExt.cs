namespace Zenvitor.LightEditorPro.Localization
{
    public static class LangExt
    {
        /// <summary>The text of the language key, as LangEx.Get.</summary>
        public static string Get(this string key)
        {
            return LangEx.Get(key);
        }
    }
}
