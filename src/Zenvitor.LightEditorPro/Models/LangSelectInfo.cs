/*
 * A selectable language entry whose Name is looked up from Lang, with the key "more" reserved for
 * an entry that has no language.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
    public class LangSelectInfo : ViewModelBase
    {
        private bool isSelected;

        public string Name { get; set; } = "";

        public bool IsSelected
        {
            get { return isSelected; }
            set { Set(() => IsSelected, ref isSelected, value); }
        }

        public bool IsTranslated
        {
            get { return isTranslated; }
            set { Set(() => IsTranslated, ref isTranslated, value); }
        }

        public string Lang { get; set; } = "";

        public string Key { get; set; } = "";
        private bool isTranslated = false;
        
        /// <summary>
        /// For the key "more", Lang is set to empty and the name comes from the localized
        /// "moreMore" text; any other key becomes Lang as well, so key "en" gives Lang "en".
        /// </summary>
        public LangSelectInfo(string key)
        {
            Key = key;
            Lang = Key == "more" ? "" : Key;
            RefreshName();
        }

        /// <summary>
        /// Name has no change notification, so a binding sees the new text only if it reads Name
        /// again. Set Lang before calling this.
        /// </summary>
        public void RefreshName()
        {
            if (Key == "more" && Lang == "")
            {
                Name = Localization.Localization.Get("moreMore");
            }
            else
            {
                Name = LangHelper.GetConvertName(Lang);
            }
        }

        public override string ToString()
        {
            return Name.ToString();
        }
    }
}
