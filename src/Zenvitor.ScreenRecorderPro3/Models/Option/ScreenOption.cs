/*
 * Represents a display in a selection list, showing a shared full-screen preview image until
 * Thumbnail is replaced.
 */
using System;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using GalaSoft.MvvmLight;

namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class ScreenOption : OptionBase
    {
        private ImageSource thumbnail = ImageResFileHelper.GetSvgImage("FullScreenPreview");

        public ScreenOption(string name, string id, int index) : base(name, id)
        {
            Index = index;
            UpdateLanguage();
        }

        public ImageSource Thumbnail
        {
            get { return thumbnail; }
            set
            {
                Set(ref thumbnail, value);
            }
        }

        public int Index { get; set; }

        public override void UpdateLanguage()
        {
            // Ignores the name given to the constructor and builds a one-based label from the
            // localized prefix, so Index 0 shows as the prefix followed by 1.
            Name = LangEx.Get("ScreenShow") + (Index + 1);
        }
    }
}
