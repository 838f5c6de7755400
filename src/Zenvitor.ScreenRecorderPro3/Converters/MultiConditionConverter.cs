/*
 * Combines boolean binding values into one boolean. With no parameter, all values are ANDed. The
 * AudioEdit parameter applies a fixed three-value rule. Any other parameter string is read as a
 * row of operators applied from left to right. A failed cast or too few values returns false.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class MultiConditionConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                bool bl = true;
                var strP = parameter as string;
                if (string.IsNullOrEmpty(strP))
                {
                    // An empty values array leaves the result true.
                    foreach (var value in values)
                    {
                        bl &= (bool)value;
                    }
                    return bl;
                }
                else
                {
                    if(strP == "AudioEdit")
                    {
                        // When values[2] is true only values[1] counts; otherwise values[0] and
                        // values[1] must both be true.
                        if((bool)values[2])
                        {
                            return (bool)values[1];
                        }else
                        {
                            return (bool)values[0] && (bool)values[1];
                        }
                    }

                    // Operator i-1 joins the running result with values[i], left to right with no
                    // precedence. '*' is AND, '|' is OR, '!' is AND NOT and '~' is OR NOT. E.g.
                    // parameter *| with true, false, true gives (true AND false) OR true = true. A
                    // value past the end of the string, or under any other character, is ignored.
                    bl = (bool)values[0];
                    for (int i = 1; i < values.Length; ++i)
                    {
                        var v = (bool)values[i];
                        if (i - 1 < strP.Length)
                        {
                            if (strP[i - 1] == '*')
                            {
                                bl &= v;
                            }
                            else if (strP[i - 1] == '|')
                            {
                                bl |= v;
                            }
                            else if (strP[i - 1] == '!')
                            {
                                bl &= !v;
                            }
                            else if (strP[i - 1] == '~')
                            {
                                bl |= !v;
                            }
                        }

                    }
                    return bl;
                }
            }
            catch
            {

            }
            return false;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }




    }
}
