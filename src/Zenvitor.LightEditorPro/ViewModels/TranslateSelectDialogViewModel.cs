/*
 * Backs a dialog for choosing a subtitle language in single-language or two-language ("origin"
 * plus another language) mode, working on a VideoAISubtitleViewModel passed in. LoadInfos
 * preselects both pickers from the subtitle model's current translation and computes Point from
 * the clip duration. The confirm command either switches display to an already translated language
 * or starts a conversion; the import command loads an SRT file under the chosen language instead.
 * In two-language mode without an "origin" translation, both paths first make the "origin" entry
 * current and build it together with the chosen language.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using System;
using System.Linq;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class TranslateSelectDialogViewModel : DialogViewModel
    {
        public VideoAISubtitleViewModel SubtitleVM { get; set; }


        private LangSelectInfo currentSingleSelect;
        public LangSelectInfo CurrentSingleSelect
        {
            get { return currentSingleSelect; }
            set { Set(ref currentSingleSelect, value); }
        }

        private LangSelectInfo currentDoubleSelect;
        public LangSelectInfo CurrentDoubleSelect
        {
            get { return currentDoubleSelect; }
            set { Set(ref currentDoubleSelect, value); }
        }

        /// <summary>
        /// True while the chosen entries aren't translated. In single mode that means the pick is
        /// missing or untranslated; in two-language mode it holds unless both picks exist and are
        /// translated. Having no setter, it is re-raised from RaisePropertyChanged.
        /// </summary>
        public bool ShowPointTip
        {
            get {
                 if(IsSelectSingle)
                {
                    return CurrentSingleSelect == null || CurrentSingleSelect.IsTranslated==false;
                }
                else
                {
                    return !(CurrentSingleSelect != null && CurrentSingleSelect.IsTranslated && CurrentDoubleSelect != null && CurrentDoubleSelect.IsTranslated);
                }
            }
        }

        private bool isSelectSingle = true;
        public bool IsSelectSingle
        {
            get { return isSelectSingle; }
            set { Set(ref isSelectSingle, value); }
        }

        private bool hasOrigin = false;
        public bool HasOrigin
        {
            get { return hasOrigin; }
            set { Set(ref hasOrigin, value); }
        }

        /// <summary>
        /// Clip duration rounded up to whole units; see LoadInfos for the arithmetic.
        /// </summary>
        private int point;
        public int Point
        {
            get { return point; }
            set { Set(ref point, value); }
        }

        /// <summary>
        /// In two-language mode this is false while no second language is chosen; SetCanSure
        /// recomputes it.
        /// </summary>
        private bool canSure = true;
        public bool CanSure
        {
            get { return canSure; }
            set { Set(ref canSure, value); }
        }

        public ICommand ShowSingleCommand { get; private set; }
        public ICommand LangSureCommand { get; private set; }
        public ICommand ImportSrtCommand { get; private set; }

        public TranslateSelectDialogViewModel() : base()
        {
            ShowSingleCommand = new RelayCommand<object>((param) => ShowSingleCommandImpl(param));
            LangSureCommand = new RelayCommand(() => LangSureCommandImpl());
            ImportSrtCommand = new RelayCommand(() => ImportSrtCommandImpl());
        }


        /// <summary>
        /// LoadInfos immediately reads SourceItem, CurrentTranslate and the language lists of
        /// subtitleVM, so they must already be populated.
        /// </summary>
        public TranslateSelectDialogViewModel(VideoAISubtitleViewModel subtitleVM) : this()
        {
            SubtitleVM = subtitleVM;          
            LoadInfos();
        }


        private void ShowSingleCommandImpl(object obj)
        {           
            // The parameter goes through Convert.ToBoolean, so it may be a bool or a string such
            // as "True". A change of IsSelectSingle doesn't recompute CanSure by itself, hence the
            // explicit call.
            IsSelectSingle = Convert.ToBoolean(obj);         
            SetCanSure();
        }

        public void LangSureCommandImpl()
        {
            // Uses the entry of the active mode; nothing happens when that picker has no
            // selection.
            LangSelectInfo langInfo = IsSelectSingle ? CurrentSingleSelect : CurrentDoubleSelect;
            if (langInfo == null)
                return;
            // With no "origin" translation yet, the origin entry is made current and translated
            // together with the chosen language, and the dialog closes right away.
            if (!HasOrigin && !IsSelectSingle)
            {
                SubtitleVM.CurrentLangSelectInfo = SubtitleVM.LangSelectSingleInfos.FirstOrDefault(item => item.Lang == "origin");
                SubtitleVM.TranslateLang("origin", Tuple.Create("origin", langInfo.Lang));
                CloseCommand.Execute(null);
            }
            else
            {
                // A language that is already translated is only switched to for display; otherwise
                // a new conversion starts.
                if (SubtitleVM.TranslateInfos.Any(o => o.Lang == langInfo.Lang))
                {
                    SwitchTranslate(langInfo.Lang, IsSelectSingle);
                }
                else
                {
                    AddTranslate(langInfo, IsSelectSingle);
                }
            }
        }

        private async void ImportSrtCommandImpl()
        {
            // Stops unless LimitSrt returns true.
            bool isActive = await SubtileHelper.LimitSrt();
            if (isActive == false)
                return;

            string srtPath = "";
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "Srt Files|*.srt";
            openFileDialog.Multiselect = false;
            if (openFileDialog.ShowDialog() == true)
            {
                srtPath = openFileDialog.FileName;
            }
            // Cancelling the file dialog leaves srtPath empty and ends the import.
            if (srtPath == "")
            {
                return;
            }
            if ((IsSelectSingle ? CurrentSingleSelect : CurrentDoubleSelect) == null)
                return;
            // The dialog closes before the import begins.
            CloseCommand.Execute(null);
            LangSelectInfo langInfo = IsSelectSingle ? CurrentSingleSelect : CurrentDoubleSelect;          
            if (!HasOrigin && !IsSelectSingle)
            {
                SubtitleVM.CurrentLangSelectInfo = SubtitleVM.LangSelectSingleInfos.FirstOrDefault(item => item.Lang == "origin");
                SubtitleVM.ImportSrt("origin", Tuple.Create("origin", langInfo.Lang), srtPath);
            }
            else
            {
                // Single mode imports under the chosen language with an empty second element;
                // two-language mode pairs the language with "origin".
                if (IsSelectSingle)
                {
                    SubtitleVM.ImportSrt(langInfo.Lang, Tuple.Create(langInfo.Lang,""), srtPath);
                }
                else
                { 
                    SubtitleVM.ImportSrt(langInfo.Lang, Tuple.Create("origin", langInfo.Lang), srtPath);
                }
            }
        }

        /// <summary>
        /// Every property change passes through here. ShowPointTip is re-raised for a mode change
        /// and for either pick, and CanSure is recomputed when the second pick changes.
        /// </summary>
        public override void RaisePropertyChanged(String propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            switch(propertyName)
            {
                case "IsSelectSingle":
                    RaisePropertyChanged("ShowPointTip");
                    break;
                case "CurrentSingleSelect":
                    RaisePropertyChanged("ShowPointTip");
                    break;
                case "CurrentDoubleSelect":
                    SetCanSure();
                    RaisePropertyChanged("ShowPointTip");
                    break;
            }
        }

        public void SetCanSure()
        {
            if (IsSelectSingle)
            {
                CanSure = true;
            }
            else
            {
                CanSure = CurrentDoubleSelect != null;
            }
        }

        /// <summary>
        /// Makes the chosen entry current, then runs the conversion with true for single-language
        /// or false for two-language output, and closes the dialog.
        /// </summary>
        private void AddTranslate(LangSelectInfo langInfo, bool isSingle)
        {
            if(langInfo == null)
            {
                return;
            }
            SubtitleVM.CurrentLangSelectInfo = langInfo;

            if (isSingle)//单语言翻译
            {
                SubtitleVM.ConvertCommand.Execute(true);
            }
            else//双语言翻译
            {
                SubtitleVM.ConvertCommand.Execute(false);               
            }
            CloseCommand.Execute(null);
        }


        /// <summary>
        /// Two-language display always pairs "origin" with the chosen language.
        /// </summary>
        private void SwitchTranslate(string lang, bool isSingle)
        {
            if(isSingle)
                SubtitleVM.SwitchLangShow(lang);
            else
                SubtitleVM.SwitchLangShow("origin", lang);
            CloseCommand.Execute(null);
        }


        public void LoadInfos()
        {
            // Clip_duration is divided by 60 and then by 1000 twice, and the result is rounded up.
            // For example, 90,000,000 gives 1,500,000, then 1.5, so Point is 2.
            Point = (int)Math.Ceiling((SubtitleVM.SourceItem.InnerClipTime.Clip_duration * 1.0 / 60.0) / 1000 / 1000);
            // An empty OtherLang means the current translation is single-language.
            IsSelectSingle = SubtitleVM.CurrentTranslate.OtherLang == "";
            if (SubtitleVM.TranslateInfos.Any(o => o.Lang == "origin"))
                HasOrigin = true;         
            // Null when the current language isn't in the single-language list.
            CurrentSingleSelect = SubtitleVM.LangSelectSingleInfos.FirstOrDefault(item => item.Lang == SubtitleVM.CurrentTranslate.Lang);
            if (SubtitleVM.CurrentTranslate.OtherLang != "")
            {
                CurrentDoubleSelect = SubtitleVM.LangSelectDoubleInfos.FirstOrDefault(item => item.Lang == SubtitleVM.CurrentTranslate.OtherLang);
            }
            else
            {
                // With no second language in use, a current language of "origin" preselects the
                // first translated entry; any other current language preselects that language
                // itself.
                if (SubtitleVM.CurrentTranslate.Lang == "origin")
                {
                    CurrentDoubleSelect = SubtitleVM.LangSelectDoubleInfos.FirstOrDefault(item => item.IsTranslated);
                }
                else
                {
                    CurrentDoubleSelect = SubtitleVM.LangSelectDoubleInfos.FirstOrDefault(item => item.Lang == SubtitleVM.CurrentTranslate.Lang);
                }
                
            }
            // Final recompute, since CurrentDoubleSelect may have been left null.
            SetCanSure();
        }      
    }


    /// <summary>
    /// Selectable language entry. The one-argument constructor derives Name from Lang through
    /// LangHelper and RefreshName can repeat that later, while the other constructor keeps the name
    /// as given.
    /// </summary>
    public class TranslateSelectInfo : ViewModelBase
    {
        private bool isSelected=false;
        public bool IsSelected
        {
            get { return isSelected; }
            set { Set(ref isSelected, value); }
        }

        public string Name { get; set; } = "";
        public string Lang { get; set; } = "";
        public string OtherLang { get; set; } = "";
      

        public TranslateSelectInfo(string lang)
        {
            Lang = lang;
            RefreshName();
        }

        public TranslateSelectInfo(string name,string lang,string otherLang="")
        {
            Name = name;
            Lang = lang;
            OtherLang = otherLang;
        }

        public void RefreshName()
        {
            Name = LangHelper.GetConvertName(Lang);
        }

    }

    
}
