/*
 * Keeps one shared, sorted list of the installed WPF font families and turns font sources into
 * display names for the current UI language. The lazily built instance fills a static FontFamily
 * list once, then OnLanguageChanged sorts it into the SystemFontFamily collection, and it sorts
 * again on every language change. LocalizedFontFamilyName, FindFontSource and GetFontNameSingle
 * share that list and a static cache from source to name. GetFontNameSingle reads a font file's
 * English family and face names for sources of the form file-path#name. GetIetfLanguageTag maps
 * the app's short language codes to the culture tags used to look up localized names.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing.Text;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using GalaSoft.MvvmLight;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.Helpers
{
    partial class DisplaySystemFontFamily : ViewModelBase
    {
        #region 参数定义
        /// <summary>
        /// Thread-safe lazy creation: the first read of Instance runs the constructor exactly once,
        /// even when several threads race for it.
        /// </summary>
        private static readonly Lazy<DisplaySystemFontFamily> LazyInstance = new Lazy<DisplaySystemFontFamily>(
            () => new DisplaySystemFontFamily(),
            LazyThreadSafetyMode.ExecutionAndPublication);

        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(DisplaySystemFontFamily));
        /// <summary>
        /// Static, so the loaded font list is shared by every caller; null means not loaded yet,
        /// and FindFontSource also rebuilds it when it is empty.
        /// </summary>
        private static ICollection<FontFamily> fontFamilies = null;

        /// <summary>
        /// Cache from a font source string to its English "family face" name, filled by
        /// GetFontNameSingle.
        /// </summary>
        private static Dictionary<string, string> fontFamiliesDic = null;

        public static DisplaySystemFontFamily Instance
        {
            get => LazyInstance.Value;
        }

        #endregion
        #region 构造方法
        /// <summary>
        /// load fonts.
        /// </summary>
        private DisplaySystemFontFamily()
        {
            try
            {
                // Created before anything that can throw, so SystemFontFamily is an empty
                // collection rather than null if font loading fails and the error is only logged.
                SystemFontFamily = new ObservableCollection<FontFamily>();
                if (fontFamiliesDic == null)
                {
                    fontFamiliesDic = new Dictionary<string, string>();
                }

                if (fontFamilies == null)
                {
                    // The system fonts are enumerated once into this list, and AddFontFamilies
                    // runs only after the list is filled.
                    fontFamilies = new List<FontFamily>();
                    foreach (var fontFamily in Fonts.SystemFontFamilies)
                    {
                        fontFamilies.Add(fontFamily);
                    }
                    AddFontFamilies();
                }

                // Subscribing before the first sort keeps the collection in step with later
                // language switches.
                Localization.Localization.LanguageChanged += OnLanguageChanged;
                OnLanguageChanged();
            }
            catch (Exception ex)
            {
                log.Error("Zenvitor.LightEditorPro.Helper.DisplaySystemFontFamily: Font load warnning! ", ex);
            }
            
        }
        private void OnLanguageChanged()
        {

            // Two passes: the first orders by display name and the second by a 0/1 language group.
            // LINQ's OrderBy is stable, so the second pass keeps the name order inside each group.
            // In a Chinese UI, a family whose localized name starts with a Chinese character (key
            // 0) comes before a Latin-named family (key 1), and names stay alphabetical within
            // each group.
            var fontList = fontFamilies
                .OrderBy(fontFamily =>
                {
                    var familyNames = fontFamily?.FamilyNames;
                    // The XmlLanguage is rebuilt for every font the sort visits and comes from
                    // CurLangInfo, while the grouping pass below and LocalizedFontFamilyName read
                    // Lang.CurrentLanguageName.
                    XmlLanguage language = XmlLanguage.GetLanguage(GetIetfLanguageTag(Localization.Localization.Instance.CurLangInfo.LanguageName));
                    try
                    {
                        // A source with '#' points at a font file followed by a family name; the
                        // file is opened so its English Win32 family name can stand in when no
                        // localized name exists, and any failure here drops to the plain fallback
                        // below.
                        if (fontFamily.Source.Split(new[] { '#' }).Count() > 1)
                        {
                            var glyphTypeface = new GlyphTypeface(new Uri(fontFamily.Source.Split(new[] { '#' })[0]));
                            var str = familyNames?.ContainsKey(language) == true
                                ? familyNames[language]
                                : glyphTypeface?.Win32FamilyNames[new CultureInfo("en-us")];
                            return str;
                        }
                    }
                    catch (Exception)
                    {
                    }

                    // Fallback sort key: the localized family name, or the FontFamily's string
                    // form.
                    return familyNames?.ContainsKey(language) == true
                        ? familyNames[language]
                        : Convert.ToString(fontFamily);
                })
                .OrderBy(fontFamily =>
                {
                    // Groups by whether the localized name begins with a CJK ideograph in
                    // U+4E00–U+9FA5: Chinese UIs put those families first (key 0), and all other
                    // languages put them last (key 1).
                    if (Lang.CurrentLanguageName == "ChineseSimplified" || Lang.CurrentLanguageName == "ChineseTraditional")
                    {
                        //zh语言，语言栏首选中文字体
                        if (Regex.IsMatch(LocalizedFontFamilyName(fontFamily), @"^[\u4e00-\u9fa5]")) //中文[\u4e00-\u9fa5]
                        {
                            return 0;
                        }
                        else
                        {
                            return 1;
                        }
                    }
                    else
                    {
                        //非zh语言，语言栏首选英文字体
                        if (Regex.IsMatch(LocalizedFontFamilyName(fontFamily), @"^[\u4e00-\u9fa5]")) //中文[\u4e00-\u9fa5]
                        {
                            return 1;
                        }
                        else
                        {
                            return 0;
                        }
                    }
                })
                .ToList();
            // Cleared and refilled in place, so bindings to this ObservableCollection stay
            // attached and see the new order.
            SystemFontFamily.Clear();
            SystemFontFamily.AddRange(fontList);

        }
        /// <summary>
        /// XmlLanguages比较复杂，存在类似en、en-US、x-HAT、en-AU相同的情况，这里简单处理不进行更详细的比较
        /// </summary>
        /// <param name="fontFamily"></param>
        /// <returns></returns>
        internal static string LocalizedFontFamilyName(FontFamily fontFamily)
        {
            try
            {
                // 字体语言资源字典取值
                string language = Lang.CurrentLanguageName;
                // For any language other than "en", the FamilyNames entry for the mapped tag wins;
                // "en", or a font lacking that entry, falls through.
                if (!String.Equals(language, "en", StringComparison.OrdinalIgnoreCase))
                {
                    var fontNameDic = fontFamily?.FamilyNames;
                    XmlLanguage lang = XmlLanguage.GetLanguage(DisplaySystemFontFamily.GetIetfLanguageTag(language));
                    if (fontNameDic?.ContainsKey(lang) ?? false)
                    {
                        return fontNameDic[lang];
                    }
                }

                var text = Convert.ToString(fontFamily);
                //处理 #Agency FB Italic的情况
                if (text.Split(new[] { '#' }).Count() > 1 && text.Contains("file:"))
                {
                    // A file-based source resolves to the English family plus face name read from
                    // the font file; e.g. "Agency FB" and "Italic" give "Agency FB Italic".
                    return Instance.GetFontNameSingle(text);
                }
            }
            catch
            {
            }
            // Reached when no rule above applied or any step threw, so the method never throws and
            // returns the FontFamily's string form.
            return Convert.ToString(fontFamily);
        }

        /// <summary>
        /// If match return source font name else return font name.
        /// </summary>
        /// <param name="fontName">fontFamily source</param>
        /// <returns></returns>
        public string FindFontSource(string fontName)
        {
            // When no list is loaded, it is built from GDI+ installed family names instead of WPF
            // system fonts, and the name is returned unchanged without searching; later calls
            // search the filled list.
            if (fontFamilies == null || fontFamilies.Count == 0)
            {
                fontFamilies = new List<FontFamily>();
                var installedFonts = new InstalledFontCollection();
                foreach (var fontFamily in installedFonts.Families)
                {
                    fontFamilies.Add(new FontFamily(fontFamily.Name));
                }
                AddFontFamilies();
                return fontName;
            }

            foreach (var fontFamily in fontFamilies)
            {
                try
                {
                    // Only file#name sources are compared, by their English "family face" name; a
                    // match returns the full source, and a source whose file can't be read is
                    // skipped.
                    if (fontFamily.Source.Split(new[] { '#' }).Count() > 1)
                    {
                        if (fontName == GetFontNameSingle(fontFamily.Source))
                        {
                            return fontFamily.Source;
                        }
                    }
                    else continue;
                }
                catch (Exception)
                {
                }
            }
            return fontName;
        }

        /// <summary>
        /// 获取Source://Hans#名称
        /// </summary>
        /// <param name="fontSource"></param>
        /// <returns></returns>
        public string GetFontNameSingle(string fontSource)
        {
            // A cached non-empty name is returned without opening the font file.
            if (fontFamiliesDic != null && fontFamiliesDic.ContainsKey(fontSource) && !string.IsNullOrEmpty(fontFamiliesDic[fontSource]))
            {
                return fontFamiliesDic[fontSource];
            }

            // Opens the file part before '#'; a missing or unreadable file throws to the caller.
            var fontFile = new GlyphTypeface(new Uri(fontSource.Split(new[] { '#' })[0]));
            // Joins the en-us family and face names with a space; the dictionary indexer throws if
            // the font has no en-us entry.
            var fontName = fontFile?.Win32FamilyNames[new CultureInfo("en-us")] + " " + fontFile.Win32FaceNames[new CultureInfo("en-us")];
            // When the cache was null, it is only created here, so that first name is returned
            // without being stored; otherwise an existing key, including one holding an empty
            // name, is overwritten.
            if (fontFamiliesDic == null)
            {
                fontFamiliesDic = new Dictionary<string, string>();
            }
            else if (fontFamiliesDic.ContainsKey(fontSource))
            {
                fontFamiliesDic[fontSource] = fontName;
            }
            else
            {
                fontFamiliesDic.Add(fontSource, fontName);
            }
            return fontName;
        }


        public ObservableCollection<FontFamily> SystemFontFamily { get; set; }


        /// <summary>
        /// Some countries have multiple codes, like cs and cz
        /// We should consider mapping all those codes when possible
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public static string GetIetfLanguageTag(string code)
        {
            try
            {
                // Short and alternate codes collapse to one culture tag, e.g. both "cs" and "cz"
                // give "cs-CZ"; matching is case-sensitive.
                switch (code)
                {
                    case "cs":
                    case "cz":
                        return "cs-CZ";
                    case "da":
                        return "da-DK";
                    case "de":
                        return "de-DE";
                    case "el":
                    case "gr":
                        return "el-GR";
                    case "es":
                        return "es-ES";
                    case "fi":
                        return "fi-FI";
                    case "fr":
                        return "fr-FR";
                    case "hu":
                        return "hu-HU";
                    case "it":
                        return "it-IT";
                    case "ja":
                    case "jp":
                        return "ja-JP";
                    case "nl":
                        return "nl-NL";
                    case "no":
                        return "nb-NO";
                    case "pl":
                        return "pl-PL";
                    case "pt":
                        return "pt-PT";
                    case "pt-br":
                    case "br":
                        return "pt-BR";
                    case "sv":
                    case "se":
                        return "sv-SE";
                    case "tr":
                        return "tr-TR";
                    case "tw":
                        return "zh-TW";
                    case "zh":
                    case "hk":
                    case "ChineseSimplified":
                        return "zh-CN";
                    default:
                        break;
                }
            }
            catch
            {
            }
            // Any unmatched code, including null and "en", ends here as "en-US".
            return "en-US";
        }

        #endregion
    }
}
