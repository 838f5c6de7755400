/*
 * Holds the application's language state as one shared instance. Initialize loads the language
 * files from the Lang folder, narrows the list to ChineseSimplified when App.IsEvritra is set, and
 * picks the current language. ChangeLanguage later switches it: it saves the name to settings,
 * updates the text tables and raises LanguageChanged. Get and the indexer look up text through
 * LangEx.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Threading;
using Zenvitor.CommUtilities.Native;
using Zenvitor.UI.Prompts.Localization;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Localization
{

    /// <summary>
    /// Represent the language information in runtime, with notify changed events.
    /// </summary>

    internal class Localization : NotifyPropertyChangedObject
    {
        /// <summary>
        /// Starts with an empty handler, so it can be raised without a null check.
        /// </summary>
        public static event Action LanguageChanged = () => { };

        private readonly ILog log = LogManager.GetLogger(typeof(Localization));
        private Localization() { }
        public void Initialize()
        {
            try
            {
                Lang.Init(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang"), null, "");
                if (Lang.LangInfos == null || Lang.LangInfos.Length == 0)
                {
                    log.Warn("No lang info loaded.");
                    // Returning here leaves LangInfos null and LangEx.LangInitialized unset.
                    return;
                }

                var langInfoList = new List<LangInfoEx>();
                foreach (var li in Lang.LangInfos)
                {
                    if (li != null)
                    {
                        langInfoList.Add(new LangInfoEx(li));
                    }
                }

                if (App.IsEvritra)
                {
                    LangInfos = langInfoList.Where(o => o.LanguageName == "ChineseSimplified").ToArray();
                }
                else
                {
                    LangInfos = langInfoList.ToArray();
                }

                // Picks the saved language from LangInfos, the filtered list, so the chosen
                // language is always one that is offered.
                CurLangInfo = CheckCurrentLanguage();

                // When the filter leaves no languages, CurLangInfo is null; the error is logged
                // but initialization is still marked done.
                if (CurLangInfo != null)
                {
                    Lang.CurrentLanguageName = CurLangInfo.LanguageName;
                    SetUIPromptsLang(CurLangInfo.LanguageName);
                    IsCHS = CurLangInfo.LanguageName == "ChineseSimplified";
                }
                else
                {
                    log.ErrorFormat("Failed to get lang info, setting is {0}.", AppSettings.Language);
                }

                LangEx.LangInitialized = true;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error in initialize language, {0}.", e.Message);
            }
        }
        public void ChangeLanguage(LangInfo info)
        {
            if (info == null)
                return;

            // Choosing the current language again does nothing, so LanguageChanged is not raised.
            if (CurLangInfo != null && CurLangInfo.LanguageName == info.LanguageName)
                return;

            try
            {
                // The name is saved and the text tables switched before CurLangInfo changes, so
                // code reacting to that change reads the new language. An exception partway leaves
                // the earlier steps applied and skips LanguageChanged.
                AppSettings.Language = info.LanguageName;
                Lang.CurrentLanguageName = info.LanguageName;
                SetUIPromptsLang(info.LanguageName);
                CurLangInfo = info;
                IsCHS = info.LanguageName == "ChineseSimplified";

                LanguageChanged();
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error in changing language, {0}, {1}.", info.LanguageName, e.Message);

            }
        }

        public void ChangeLanguage(string langName)
        {
            // Only languages in the offered list are matched; an unknown or empty name changes
            // nothing.
            if (!string.IsNullOrEmpty(langName) && Lang.LangInfos != null && Lang.LangInfos.Length > 0)
            {
                foreach (var langInfo in LangInfos)
                {
                    if (langInfo.LanguageName == langName)
                    {
                        this.ChangeLanguage(langInfo);
                        return;
                    }
                }
            }
        }
        private LangInfo CheckCurrentLanguage()
        {
            if (LangInfos == null || LangInfos.Length == 0)
                return null;

            var isLanguageEmpty = string.IsNullOrEmpty(AppSettings.Language);
            LangInfo langInfo = null;
            
            foreach (var info in LangInfos)
            {
                if (info != null)
                {
                    // An exact match on the saved name wins at once. Otherwise English is the
                    // fallback, then the first entry. With a saved "French" absent from
                    // [ChineseSimplified, English], the result is English.
                    if (!isLanguageEmpty && info.LanguageName == AppSettings.Language)
                    {
                        return info;
                    }

                    if (info.LanguageName == "English")
                    {
                        langInfo = info;
                    }
                }
            }

            if (langInfo != null)
            {
                // A fallback choice is written back to the settings so later starts find it
                // directly.
                AppSettings.Language = langInfo.LanguageName;
                return langInfo;
            }

            // The fallback uses index 0; LangInfos holds no null entries.
            AppSettings.Language = LangInfos[0].LanguageName;
            return LangInfos[0];
        }

        private static void SetUIPromptsLang(string langName)
        {
            L10N.CurLanguage = langName;
            L10N.SetLangTable(Lang.GetCommLangTable(langName));
        }

        public LangInfoEx[] LangInfos { get; private set; }
        private LangInfo curLangInfo;
        public LangInfo CurLangInfo
        {
            get => curLangInfo;
            // Set comes from the base class; LangTextExtension binds to this property.
            set => Set(nameof(CurLangInfo), ref curLangInfo, value);
        }

        private bool isCHS;

        public bool IsCHS
        {
            get => isCHS;
            set => Set(nameof(IsCHS), ref isCHS, value);
        }

        public string this[string key] => LangEx.Get(key);

        /// <summary>
        /// Created eagerly with the type; the private constructor keeps this the only instance.
        /// </summary>
        public static Localization Instance { get; } = new Localization();


        public static string Get(string key)
        {
            if (string.IsNullOrEmpty(key))
                return "";

            try
            {
                return Instance[key];
            }
            catch
            {
                // A failed lookup shows the key between hash marks, e.g. "#Title#", so missing
                // text is visible in the UI.
                return "#" + key + "#";
            }
        }
    }
}
