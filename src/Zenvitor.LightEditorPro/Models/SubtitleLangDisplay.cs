/*
 * Pairs a type number with a language label, and ToString returns the label so list controls
 * display it.
 */
using Zenvitor.LightEditorPro.Localization;
using GalaSoft.MvvmLight;
using System;

namespace Zenvitor.LightEditorPro.Models
{
    public class SubtitleLangDisplay
    {
       
        public int Type { get; set; }
        /// <summary>
        /// 语言
        /// </summary>
        public string LangDisplay { get; set; }

        public override string ToString()
        {
            return LangDisplay;
        }
    }
}
