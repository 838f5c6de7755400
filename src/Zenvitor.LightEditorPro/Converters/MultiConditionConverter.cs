/*
 * Combines several bound bools into one, with the rule set by the parameter string. No parameter
 * ANDs all the values, and "AudioEdit" is a fixed three-value rule. Any other string is read as a
 * chain of operators, where character i-1 folds values[i] into the running result. A cast or index
 * failure, such as a non-bool or unset binding value, yields false.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class MultiConditionConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                bool res = true;
                var logicalString = parameter as string;
                if (string.IsNullOrEmpty(logicalString))
                {
                    foreach (var item in values)
                    {
                        res &= (bool)item;
                    }
                    return res;
                }
                // If values[2] is true, the result is values[1] alone; otherwise values[0] and
                // values[1] must both be true. Fewer than three values throws, giving false.
                if (logicalString=="AudioEdit")
                {
                    if ((bool)values[2])
                    {
                        return (bool)values[1];
                    }
                    else
                    {
                        return (bool)values[0]&&(bool)values[1];
                    }
                }

                res = (bool) values[0];
                // Operators apply strictly left to right with no precedence: "*|" on
                // true,false,true gives (true AND false) OR true = true. '!' means AND NOT and '~'
                // means OR NOT. Values beyond the string's length, and unknown characters, leave
                // the result unchanged.
                for (var i = 1; i < values.Length; i++)
                {
                    var k = (bool)values[i];
                    if (i - 1 < logicalString.Length)
                    {
                        var item = logicalString[i - 1];
                        if (item == '*')
                        {
                            res &= k;
                        }
                        else if (item == '|')
                        {

                            res |= k;
                        }
                        else if (item == '!')
                        {
                            res &= !k;
                        }
                        else if (item == '~')
                        {
                            res |= !k;
                        }
                    }
                    
                }

                return res;
            }
            catch
            {
                
            }
            return false;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
