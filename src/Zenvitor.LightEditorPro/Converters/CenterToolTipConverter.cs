/*
 * Computes a horizontal offset for a popup from two doubles, with values[0] as the owner width and
 * values[1] as the popup width. The parameter string selects the formula, and without a matching
 * parameter the popup is centred on the owner. Any cast failure returns 0 from the catch, such as
 * a null or non-double entry or fewer than two values.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class CenterToolTipConverter:IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                //声音
                if (parameter!=null&&parameter.ToString() == "EditAudioVolumn")
                {
                    double objectW = (double)values[0];
                    double toolTipW = (double)values[1];
                    // Only the popup width is used here: a popup 200 wide gives -100, which shifts
                    // it left by half its width.
                    return (double)toolTipW / 2 * -1;
                }
                else if(parameter != null && parameter.ToString() == "EditExportPop")//导出编辑
                {
                    double objectW = (double)values[0];
                    double toolTipW = (double)values[1];
                    if (toolTipW < 120)
                    {
                        // For popups narrower than 120 with owner 40 and popup 100, the result is
                        // -(100-40+17)/2 = -38.5.
                        return (double)(toolTipW-objectW + 17) / 2 * -1;
                    }
                    else if (toolTipW > 184)
                    {
                        // Popup widths above 184 are clamped to 184. Widths from 120 to 184 fall
                        // through to the fixed 150 below, so owner 40 gives -55.
                        return (double)(184 - objectW) / 2 * -1;
                    }
                    
                    return (double)(150 - objectW) / 2 * -1;
                }
                else if (parameter != null && parameter.ToString() == "LangPop")//语言选择
                {
                    double objectW = (double)values[0];
                    double toolTipW = (double)values[1];
                    // Aligns the popup's right edge with the owner's, then adds 17: popup 120 and
                    // owner 40 give -80+17 = -63.
                    return -1 * (toolTipW - objectW) + 17;
                }
                else if (parameter != null && parameter.ToString() == "popRecordingStop")//录屏tip
                {
                    double objectW = (double)values[0];
                    double toolTipW = (double)values[1];
                    // Owner 100 and popup 60 give 100-60-22 = 18.
                    return objectW- toolTipW-22;
                }

                double o = (double)values[0];
                double i = (double)values[1];
                // Default centring: owner 100 and popup 60 give 50-30 = 20.
                return o / 2 - i / 2;
            }
            catch { }
            return 0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
