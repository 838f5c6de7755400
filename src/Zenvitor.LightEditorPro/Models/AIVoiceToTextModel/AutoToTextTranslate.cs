/*
 * Drives the choice of translation language for an AI voice-to-text result. It builds one entry
 * for "origin" plus one per supported code other than the source language, and tracks the origin
 * entry and the chosen target. In single mode either origin or one target is selected; in
 * bilingual mode origin stays selected alongside one target. RefreshInfos loads the saved state
 * from the current detail, and the click and switch commands change the selection and the detail's
 * RetryVisibility. Each path ends in RefreshTranslateState, which derives CanTranslate and
 * ShowTip; StartTranslate passes the target and mode to main.Translate.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using RecCloud.WebServer;
using RecCloud.WebServer.Model.SunmmaryResult;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Models.AIVoiceToTextModel
{
    internal class AutoToTextTranslate : ObservableObject
    {
        /// <summary>
        /// The order here is the display order, and "origin" stands for the untranslated text.
        /// </summary>
        string[] allLangs = new string[] { "origin", "zh", "en", "tw", "fr", "ja", "pt", "es", "de" };

        private AIVoiceToTextViewModel main;

        public ObservableCollection<AutoToTextTranslateInfo> TranslateInfos { get; set; }

        private bool isDouble = false;

        public bool IsDouble
        {
            get
            {
                return isDouble;
            }
            set
            {
                Set(ref isDouble, value);
            }
        }

        private bool showTip = false;
        public bool ShowTip
        {
            get
            {
                return showTip;
            }
            set
            {
                Set(ref showTip, value);
            }
        }

        private bool canTranslate = true;
        public bool CanTranslate
        {
            get
            {
                return canTranslate;
            }
            set
            {
                Set(ref canTranslate, value);
            }
        }

        public ICommand LangClickCommand { get; private set; }

        public ICommand SwitchCommand { get; private set; }

        public ICommand StartTranslateCommand { get; private set; }

        public AutoToTextTranslate(AIVoiceToTextViewModel vm)
        {
            LangClickCommand = new RelayCommand<object>(param => LangClickCommandImpl(param));
            SwitchCommand = new RelayCommand<object>(param => SwitchCommandImpl(param));
            StartTranslateCommand = new RelayCommand<object>(param => StartTranslateCommandImpl(param));

            TranslateInfos = new ObservableCollection<AutoToTextTranslateInfo>();
            main = vm;

            InitInfos();
        }

        /// <summary>
        /// originInfo is the "origin" entry; otherInfo is the selected target, or null when none is
        /// chosen.
        /// </summary>
        private AutoToTextTranslateInfo originInfo;
        private AutoToTextTranslateInfo otherInfo;
        public void InitInfos()
        {
            // With no transcription no entries are built and originInfo stays unset; the click and
            // switch handlers need it, so they depend on an earlier successful run.
            if (main.CurrentAIVoiceToTextDetail.AudioToTextItem == null) return;

            string originLang = main.CurrentAIVoiceToTextDetail.SourceLanguage;

            TranslateInfos.Clear();
            foreach (string key in allLangs)
            {
                if (key == "origin")
                {
                    // The origin entry carries the source language only when that code is in
                    // allLangs; otherwise its Lang is empty and RefreshName uses the plain form.
                    if(allLangs.Contains(originLang))
                    {
                        TranslateInfos.Add(new AutoToTextTranslateInfo(key, originLang));
                    }
                    else
                    {
                        TranslateInfos.Add(new AutoToTextTranslateInfo(key, ""));
                    }
                }
                else if(key != originLang)
                {
                    TranslateInfos.Add(new AutoToTextTranslateInfo(key));
                }
            }

            originInfo = TranslateInfos.FirstOrDefault(x => x.Key == "origin");
            // New entries start unselected, so otherInfo is null here until RefreshInfos applies
            // the saved selection.
            otherInfo = TranslateInfos.FirstOrDefault(x => x.Key != "origin" && x.IsSelected);
            RefreshInfos();
        }

        /// <summary>
        /// Applies the saved translation state, where selected_type 2 means bilingual. Every
        /// entry's flags are reset, then the entry is marked translated when its key is in
        /// languages and selected when its key equals selected_language. Origin is also selected in
        /// bilingual mode, and Retry stays visible only when origin alone is selected. Example:
        /// languages ["fr"], selected "fr", type 1 gives fr selected and translated, origin
        /// unselected, otherInfo fr and Retry hidden.
        /// </summary>
        public void RefreshInfos()
        {
            SunmmaryResultTranslation translateInfo = main.CurrentAIVoiceToTextDetail.TranslationLangInfo;
            if (translateInfo != null)
            {
                var languages = translateInfo.languages;
                var langSelect = translateInfo.selected_language;

                // Missing lists return before any flag changes, leaving the previous selection,
                // CanTranslate and ShowTip as they were.
                if (languages == null || langSelect == null) return;

                IsDouble = translateInfo.selected_type == 2;
                otherInfo = null;

                main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Visible;

                foreach (var item in TranslateInfos)
                {
                    item.IsTranslated = false;
                    item.IsSelected = false;

                    if (languages.Contains(item.Key))
                    {
                        item.IsTranslated = true;
                    }
                    if (item.Key == langSelect)
                    {
                        item.IsSelected = true;
                        if (langSelect != "origin")
                        {
                            otherInfo = item;
                            main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Collapsed;
                        }
                    }
                    if(IsDouble && item.Key == "origin")
                    {
                        item.IsSelected = true;
                        main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Collapsed;
                    }
                }

                RefreshTranslateState();
            }
        }

        /// <summary>
        /// In bilingual mode origin stays selected and a click swaps the target. In single mode
        /// exactly one of origin or a target ends up selected. Retry becomes visible when origin is
        /// clicked and is hidden when a target is clicked. RefreshTranslateState runs even when the
        /// parameter is not an entry.
        /// </summary>
        public void LangClickCommandImpl(object para)
        {
            var info = para as AutoToTextTranslateInfo;
            Console.WriteLine(info?.Key);
            if (info != null)
            {
                if (IsDouble)
                {
                    originInfo.IsSelected = true;

                    if (info.Key != "origin")
                    {
                        if (otherInfo != null)
                        {
                            otherInfo.IsSelected = false;
                        }
                        otherInfo = info;
                        otherInfo.IsSelected = true;
                        main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Collapsed;
                    }
                    else
                    {
                        main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Visible;
                    }
                }
                else
                {
                    if (info.Key != "origin")
                    {
                        originInfo.IsSelected = false;
                        if (otherInfo != null)
                        {
                            otherInfo.IsSelected = false;
                        }
                        otherInfo = info;
                        otherInfo.IsSelected = true;
                        main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Collapsed;
                    }
                    else
                    {
                        originInfo.IsSelected = true;
                        if (otherInfo != null)
                        {
                            otherInfo.IsSelected = false;
                            // Clearing otherInfo is what tells StartTranslate and
                            // RefreshTranslateState that origin is the single choice.
                            otherInfo = null;
                        }
                        main.CurrentAIVoiceToTextDetail.RetryVisibility = Visibility.Visible;
                    }
                }
            }
            RefreshTranslateState();
        }

        /// <summary>
        /// A null parameter counts as false. Turning bilingual on selects origin and any existing
        /// target. Turning it off deselects origin when the target is selected, or selects origin
        /// when there is no target. RetryVisibility is not changed here.
        /// </summary>
        public void SwitchCommandImpl(object para)
        {
            bool isDouble = Convert.ToBoolean(para ?? false);
            IsDouble = isDouble;
            if (IsDouble)
            {
                originInfo.IsSelected = true;
                if (otherInfo != null)
                {
                    otherInfo.IsSelected = true;
                }
            }
            else
            {
                if (otherInfo != null)
                {
                    if (otherInfo.IsSelected)
                    {
                        originInfo.IsSelected = false;
                    }
                }
                else
                {
                    originInfo.IsSelected = true;
                }
            }
            RefreshTranslateState();
        }

        /// <summary>
        /// Relies on otherInfo being set when IsDouble is true; in single mode nothing is translated
        /// while neither origin nor a target is selected. The translate type passed is 2 for
        /// bilingual and 1 for single.
        /// </summary>
        public void StartTranslateCommandImpl(object para)
        {
            string toLang = "";
            if (IsDouble)
            {
                toLang = otherInfo.Key;
            }
            else
            {
                if (!originInfo.IsSelected && otherInfo == null) return;
                // Origin takes precedence whenever it is selected.
                toLang = originInfo.IsSelected ? originInfo.Key : otherInfo.Key;
            }

            main.Translate(toLang, IsDouble ? 2 : 1);
        }

        /// <summary>
        /// CanTranslate is false only in bilingual mode with no target. ShowTip is true when the
        /// language that would be translated has no result yet; in single mode with no target it
        /// stays false even if origin is untranslated.
        /// </summary>
        public void RefreshTranslateState()
        {
            CanTranslate = true;
            if (IsDouble)
            {
                if(otherInfo != null)
                {
                    ShowTip = !otherInfo.IsTranslated;
                }
                else
                {
                    CanTranslate = false;
                    ShowTip = false;
                }

            }
            else
            {
                if(otherInfo != null)
                {
                    ShowTip = originInfo.IsSelected ? !originInfo.IsTranslated : !otherInfo.IsTranslated;
                }
                else
                {
                    ShowTip = false;
                }
            }
        }
    }

    /// <summary>
    /// One selectable entry: Key identifies it ("origin" or a language code), and Lang is the code
    /// whose display name is shown. IsSelected and IsTranslated notify on change; Name, Key and
    /// Lang are plain properties, so a later RefreshName does not notify bindings.
    /// </summary>
    public class AutoToTextTranslateInfo : ObservableObject
    {
        private bool isSelected;

        public bool IsSelected
        {
            get
            {
                return isSelected;
            }
            set
            {
                Set(ref isSelected, value);
            }
        }

        public bool IsTranslated
        {
            get
            {
                return isTranslated;
            }
            set
            {
                Set(ref isTranslated, value);
            }
        }
        private bool isTranslated = false;

        public string Name { get; set; } = "";
        public string Lang { get; set; } = "";

        public string Key { get; set; } = "";

        public AutoToTextTranslateInfo(string key)
        {
            this.Lang = this.Key = key;

            RefreshName();
        }

        public AutoToTextTranslateInfo(string key, string lang)
        {
            this.Key = key;
            this.Lang = lang;

            RefreshName();
        }

        public void RefreshName()
        {
            // An origin entry with a known language shows that language's name followed by the
            // origin name in parentheses.
            if (Key == "origin" && Lang != "")
            {
                Name = LangHelper.GetConvertName(Lang) + "(" + LangHelper.GetConvertName("origin") + ")";
            }
            else
            {
                this.Name = LangHelper.GetConvertName(Lang);
            }
        }

        /// <summary>
        /// Returns the display name, so the entry shows its name wherever it is rendered as text.
        /// </summary>
        public override string ToString()
        {
            return Name.ToString();
        }
    }
}
