/*
 * Holds one entry of a language selection list: a key, the language code derived from it, a
 * display name, and bound selected and translated flags; the key more stands for an extra option
 * whose code is empty.
 */
using Zenvitor.LightEditorPro.Helpers;
using GalaSoft.MvvmLight;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class LangSelectInfo : ViewModelBase
    {
        public bool IsSelected
        {
            get => _isSelected; set
            {
                Set(nameof(IsSelected), ref _isSelected, value);
            }
        }
        bool _isSelected;
        public bool IsTranslated { get => _isTranslated; set => Set(nameof(IsTranslated), ref _isTranslated, value); }
        bool _isTranslated;
        /// <summary>
        /// 系统识别key
        /// </summary>
        public string Key { get; set; } = "";
        /// <summary>
        /// 语言key 更多选项 lang 为""
        /// </summary>
        public string Lang { get; set; } = "";
        public LangSelectInfo(string key)
        {
            // The more key maps to an empty Lang, which RefreshName uses to pick the localized
            // label instead of a converted language name; RefreshName can be called again to
            // recompute Name.
            Key = key; Lang = Key == "more" ? "" : Key; RefreshName();
        }
        public string Name { get; set; } = "";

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
