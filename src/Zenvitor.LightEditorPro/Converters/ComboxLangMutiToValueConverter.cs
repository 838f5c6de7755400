/*
 * Produces display text for combo box items from a multi-binding of the item value and a kind
 * string, but only when the parameter is "comboxItem". The "ConvertLang" kind goes through
 * LangHelper.GetConvertName. The "ExportType" kind maps mp4, srt and txt to a localized label plus
 * the format in capitals. Every other case returns the first value unchanged, or an empty string
 * when the values array is empty.
 */
using System;
using System.Linq;
using System.Windows.Data;
using Zenvitor.LightEditorPro.Helpers;

namespace Zenvitor.LightEditorPro.Converters
{
    class ComboxLangMutiToValueConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string parameterStr = parameter as string;

            try
            {
                if (parameterStr == "comboxItem")
                {
                    // Null entries become empty strings, so neither switch sees null. Fewer than
                    // two values throws, and the catch swallows it.
                    string v = (values[0] ?? "").ToString();
                    string p = (values[1] ?? "").ToString();

                    switch (p)
                    {
                        case "ConvertLang":
                            return LangHelper.GetConvertName(v);
                        case "ExportType":
                            switch (v)
                            {
                                case "mp4":
                                    // For example, "mp4" becomes the localized text for "video"
                                    // followed by (MP4).
                                    return string.Format("{0}(MP4)", Zenvitor.CommUtilities.Native.Lang.Get("video"));
                                case "srt":
                                    return string.Format("{0}(SRT)", Zenvitor.CommUtilities.Native.Lang.Get("subtitle"));
                                case "txt":
                                    return string.Format("{0}(TXT)", Zenvitor.CommUtilities.Native.Lang.Get("subtitle"));
                                default:
                                    return v;
                            }

                    }

                }
            }
            catch { }


            // This is the fallback for other parameters, other kinds and caught exceptions.
            if (values.Count() > 0)
                return values[0];

            return "";
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
