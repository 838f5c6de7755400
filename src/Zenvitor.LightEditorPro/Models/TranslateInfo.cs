/*
 * Bindable state for one translation track: its language, a second language, a name, a selection
 * flag and a double flag, plus its subtitle entries. Lang starts as "origin" and OtherLang as
 * empty. SubtitleList is a plain List created by the constructor, so adding entries to it or
 * replacing it raises no notification.
 */
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight;
using System.Collections.Generic;

namespace Zenvitor.LightEditorPro.Models
{
    public class TranslateInfo : ViewModelBase
    {
        private bool isDouble = false;
        public bool IsDouble
        {
            get { return isDouble; }
            set { Set(() => IsDouble, ref isDouble, value); }
        }

        private bool isSelected;
        public bool IsSelected
        {
            get { return isSelected; }
            set { Set(() => IsSelected, ref isSelected, value); }
        }

        string lang ="origin";
        public string Lang
        {
            get { return lang; }
            set { Set(() => Lang, ref lang, value); }
        }

        string otherLang = "";
        public string OtherLang
        {
            get { return otherLang; }
            set { Set(() => OtherLang, ref otherLang, value); }
        }

        string name = "";
        public string Name
        {
            get { return name; }
            set { Set(() => Name, ref name, value); }
        }

        public List<SubtitleInfo> SubtitleList { get; set; }

        public TranslateInfo()
        {
            SubtitleList = new List<SubtitleInfo>();
        }
    }
}
