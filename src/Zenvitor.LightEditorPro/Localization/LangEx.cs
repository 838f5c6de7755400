/*
 * Supplies localized text and language switching for the WPF interface. Localization.Initialize
 * loads languages from the Lang folder under App.RootDir, wraps them as LangInfoEx and picks a
 * start language from AppSettings.Language. It then pushes the chosen name to Lang, to the
 * UI.Prompts table and to IsCHS before marking LangEx as initialized. Until that flag is set,
 * every lookup returns the "#key#" placeholder. LangTextExtension bindings listen to
 * Localization.Instance.CurLangInfo, so ChangeLanguage refreshes bound text and then raises
 * LanguageChanged.
 */
using Zenvitor.Utils.WinAPI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Media.Imaging;
using System.Drawing;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Data;
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Converters;

namespace Zenvitor.LightEditorPro.Localization
{
    internal class LangEx
    {
        /// <summary>
        /// Initialize sets this after a successful load; while it is false, Get never calls
        /// Lang.Get.
        /// </summary>
        public static bool LangInitialized { get; set; }

        /// <summary>
        /// An empty or null key gives an empty string; any other key gives "#key#" until
        /// initialization, then the Lang lookup.
        /// </summary>
        public static string Get(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                return "";
            }

            return !LangInitialized ? "#" + key + "#" : Lang.Get(key, false, true);
        }

    }

    /// <summary>
    /// Copies DisplayName, File and LanguageName into a new instance, so the objects in
    /// Localization.LangInfos are distinct from those in Lang.LangInfos; a null source throws
    /// ArgumentNullException.
    /// </summary>
    internal class LangInfoEx : LangInfo
    {
        public LangInfoEx(LangInfo langInfo)
        {
            if (langInfo == null)
            {
                throw new ArgumentNullException("LangInfo for LangInfoEx");
            }

            this.DisplayName = langInfo.DisplayName;
            this.File = langInfo.File;
            this.LanguageName = langInfo.LanguageName;
        }

        /// <summary>
        /// Converts a GDI+ bitmap to a WPF ImageSource through an HBITMAP handle. The handle is
        /// released with DeleteObject once the BitmapSource has been created from it, and a failed
        /// release throws Win32Exception instead of returning the image. A null bitmap returns
        /// null.
        /// </summary>
        private static ImageSource ChangeBitmapToImageSource(Bitmap bitmap)
        {
            if (bitmap == null)
            {
                return null;
            }

            nint hBitmap = bitmap.GetHbitmap();
            var source = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());

            if (!GDI32.DeleteObject(hBitmap))
            {
                throw new Win32Exception("GDI32. DeleteObject Failed");
            }

            return source;
        }
    }

    /// <summary>
    /// One-way MultiBinding whose converter receives values in a fixed order: CurLangInfo of the
    /// Localization singleton, then the key as a constant-source binding if it is non-empty, then
    /// the caller's bindings. Because the first binding follows CurLangInfo, each language change
    /// re-runs the converter. With an empty key the caller's bindings start at index 1 instead of
    /// 2.
    /// </summary>
    internal class LangTextExtension : MultiBinding
    {
        /// <summary>
        /// A single converter instance is shared by every LangTextExtension.
        /// </summary>
        private static LangTextLocalizationMultiConverter ConverterInstance { get; } = new LangTextLocalizationMultiConverter();

        public LangTextExtension(string key)
            : this(key, new Binding[0])
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0)
            : this(key, new[] { keyOrBinding0 })
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0, Binding binding1)
            : this(key, new[] { keyOrBinding0, binding1 })
        {
        }

        public LangTextExtension(string key, IEnumerable<Binding> bindings)
        {
            this.Mode = BindingMode.OneWay;
            this.Converter = ConverterInstance;

            // add notifier
            this.Bindings.Add(new Binding("CurLangInfo")
            {
                Source = Localization.Instance,
                Mode = BindingMode.OneWay
            });

            // add custom props
            if (!string.IsNullOrEmpty(key))
            {
                this.Bindings.Add(new Binding
                {
                    Source = key,
                    Mode = BindingMode.OneWay
                });
            }

            // add custom binding
            foreach (var b in bindings)
            {
                this.Bindings.Add(b);
            }
        }
    }

    /// <summary>
    /// Singleton with a private constructor that holds the available and current languages.
    /// LangInfos stays null until Initialize has loaded at least one language, so
    /// ChangeLanguage(string) needs Initialize to have run first.
    /// </summary>
    internal class Localization : NotifyPropertyChangedObject
    {
        public static Localization Instance { get; } = new Localization();
        /// <summary>
        /// Starts with an empty handler so it can be invoked without a null check;
        /// ChangeLanguage(LangInfo) raises it after all language state has been updated.
        /// </summary>
        public static event Action LanguageChanged = () => { };

        public static string Get(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                return "";
            }

            // Any exception from the indexer becomes the same "#key#" placeholder that LangEx.Get
            // returns before initialization.
            try
            {
                return Instance[key];
            }
            catch
            {
                return "#" + key + "#";
            }
        }

        private LangInfo curLangInfo;

        public LangInfo CurLangInfo
        {
            get
            {
                return curLangInfo;
            }
            set
            {
                // Assigning through Set lets the CurLangInfo binding in LangTextExtension observe
                // the change.
                Set<LangInfo>(nameof(CurLangInfo), ref curLangInfo, value);
            }
        }

        private bool isCHS = false;
        /// <summary>
        /// True only when the current language name is exactly "ChineseSimplified".
        /// </summary>
        public bool IsCHS
        {
            get
            {
                return isCHS;
            }
            set
            {
                Set(nameof(IsCHS), ref isCHS, value);
            }
        }

        public LangInfoEx[] LangInfos { get; private set; }

        public string this[string key]
        {
            get
            {
                return LangEx.Get(key);
            }
        }

        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(Localization));

        private Localization()
        {
        }

        public void Initialize()
        {
            try
            {
                var langDir = System.IO.Path.Combine(App.RootDir, "Lang");
                Lang.Init(langDir, null, "");

                // When no languages are loaded the method returns before LangInitialized is set,
                // so every LangEx.Get keeps returning "#key#".
                if (Lang.LangInfos == null || Lang.LangInfos.Length == 0)
                {
                    log.Warn("No lang info loaded.");
                    return;
                }

                var info = new List<LangInfoEx>();
                // Null entries from Lang are skipped, so LangInfos can be shorter than
                // Lang.LangInfos.
                foreach (var langInfo in Lang.LangInfos)
                {
                    if (langInfo == null)
                    {
                        continue;
                    }
                    info.Add(new LangInfoEx(langInfo));
                }
                LangInfos = info.ToArray();

                //init current language
                CurLangInfo = CheckCurrentLanguage();
                // CheckCurrentLanguage returns the raw Lang entry rather than a LangInfoEx, so
                // CurLangInfo is not one of the LangInfos objects; the rest of the class compares
                // languages by LanguageName.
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

                // This is reached even when no current language could be chosen, so lookups go to
                // Lang.Get from here on in both cases.
                LangEx.LangInitialized = true;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed; LangInitialized stays false if the failure
                // happens before it is set.
                log.ErrorFormat("Error in initialize language, {0}.", ex.Message);
            }
        }

        public void ChangeLanguage(LangInfo info)
        {
            // Null, or the name of the language already active, does nothing, so LanguageChanged
            // is not raised for an unchanged choice.
            if (info == null || (CurLangInfo != null && CurLangInfo.LanguageName == info.LanguageName))
            {
                return;
            }

            try
            {
                // Lang and the saved setting are updated before CurLangInfo, so text refreshed
                // through the CurLangInfo binding is looked up while Lang.CurrentLanguageName
                // already holds the new name.
                Lang.CurrentLanguageName = info.LanguageName;
                AppSettings.Language = info.LanguageName;
                SetUIPromptsLang(info.LanguageName);
                CurLangInfo = info;
                IsCHS = info.LanguageName == "ChineseSimplified";

                LanguageChanged();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in changing language, {0}, {1}.", info.LanguageName, ex.Message);
            }
        }

        public void ChangeLanguage(string langName)
        {
            if (string.IsNullOrEmpty(langName) || Lang.LangInfos == null || Lang.LangInfos.Length == 0)
            {
                return;
            }

            // The first entry with an exactly equal name wins; an unknown name changes nothing.
            foreach (var v in this.LangInfos)
            {
                if (v.LanguageName == langName)
                {
                    this.ChangeLanguage(v);
                    break;
                }
            }
        }

        /// <summary>
        /// Chooses the start language: the first non-null entry whose name equals
        /// AppSettings.Language, otherwise the last entry named "English", otherwise the first
        /// entry. A fallback is written back to AppSettings.Language. Example: with the setting
        /// "German" and only English and French loaded, it returns the English entry and stores
        /// "English".
        /// </summary>
        private LangInfo CheckCurrentLanguage()
        {
            if (Lang.LangInfos == null || Lang.LangInfos.Length == 0)
            {
                return null;
            }

            bool isEmpty = String.IsNullOrEmpty(AppSettings.Language);
            LangInfo engInfo = null;

            foreach (var l in Lang.LangInfos)
            {
                if (l == null)
                {
                    continue;
                }

                if (!isEmpty)
                {
                    if (l.LanguageName == AppSettings.Language)
                    {
                        return l;
                    }
                }

                if (l.LanguageName == "English")
                {
                    engInfo = l;
                }
            }
            if (engInfo != null)
            {
                AppSettings.Language = engInfo.LanguageName;
                return engInfo;
            }
            else
            {
                AppSettings.Language = Lang.LangInfos[0].LanguageName;
                return Lang.LangInfos[0];
            }
        }

        /// <summary>
        /// Keeps the UI.Prompts library in step by giving it the same language name and the table
        /// Lang.GetCommLangTable returns for that name.
        /// </summary>
        private static void SetUIPromptsLang(string langName)
        {
            Zenvitor.UI.Prompts.Localization.L10N.CurLanguage = langName;
            Zenvitor.UI.Prompts.Localization.L10N.SetLangTable(Lang.GetCommLangTable(langName));
        }
    }
}
