/*
 * An option with an SVG icon whose shown Name is always the localized form of the name passed in.
 * UpdateLanguage reads it again, and the constructor calls it once so Name is translated from the
 * start.
 */
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Localization;
using GalaSoft.MvvmLight;

namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class MoreRecOption : OptionBase
    {
        private readonly string nameKey;
        private ImageSource icon;

        public MoreRecOption(string name, string id, string imgName) : base(name, id)
        {
            Icon = Helpers.ImageResFileHelper.GetSvgImage(imgName);
            nameKey = name;
            UpdateLanguage();
        }

        public ImageSource Icon
        {
            get { return icon; }
            set
            {
                Set(ref icon, value);
            }
        }
        public override void UpdateLanguage()
        {
            base.UpdateLanguage();

            Name = LangEx.Get(nameKey);
        }
    }
}
