/*
 * Derives a Visibility from several bound values, and the parameter string chooses how. It covers
 * Visibility checks for video editing and the main-window list arrows, boolean Or and And, and a
 * three-way inverted Or. An unmatched parameter, too few values or an exception leaves the result
 * Visible, so a failure shows the element rather than hiding it.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class MutiVisibilityConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A null parameter makes strP.Equals throw, and the catch turns that into Visible.
            var strP = parameter as string;
            try
            {
                if (strP.Equals("ShowVideoEdit")&&values.Length>=1)
                {
                    // Visible only when values[0] is Visibility.Visible and the flag in values[1]
                    // is false. With a single value, values[1] throws and the result is Visible.
                    if ((values[0].Equals(Visibility.Visible))&&((!((Boolean)values[1]))))
                    {
                        return Visibility.Visible;
                    }
                    return Visibility.Collapsed;
                }else if(strP=="MainWindowsListDown" && values.Length > 1)
                {
                    // The down arrow hides when values[0] is Hidden or values[1] is anything other
                    // than Visible (0). The up branch reverses the second test, so when values[0]
                    // is not Hidden exactly one of the two arrows shows.
                    var result = ((Visibility)values[0])==Visibility.Hidden;

                    var result1 = (byte)((Visibility)values[1]) != 0;

                    if (result || result1) return Visibility.Hidden;

                    return Visibility.Visible;
                }else if (strP == "MainWindowsListUp" && values.Length > 1)
                {
                    var result = ((Visibility)values[0]) == Visibility.Hidden;

                    var result1 = (byte)((Visibility)values[1]) == 0;

                    if (result || result1) return Visibility.Hidden;

                    return Visibility.Visible;
                }else if (strP == "Or" && values.Length > 1)
                {
                    var bl1 = (bool)values[0];
                    var bl2 = (bool)values[1];
                    if (bl1||bl2)
                    {
                        return Visibility.Visible;
                    }
                    else
                    {
                        return Visibility.Collapsed;
                    }
                }else if (strP == "And" && values.Length > 1)
                {
                    var  bl = (bool)values[0];
                    // values[0] seeds the result and is ANDed again inside the loop, which does
                    // not change the outcome; any false value gives Collapsed.
                    foreach (var value in values)
                    {
                        bl = bl && (bool)value;
                    }
                    if (bl)
                    {
                        return Visibility.Visible;
                    }
                    else
                    {
                        return Visibility.Collapsed;
                    }
                }else if (strP == "MainAnd" && values.Length > 1)
                {
                    // Gives the same result as the And branch.
                    var bl = (bool) values[0];
                    foreach (var value in values)
                    {
                        bl = bl && (bool)value;
                    }
                    if (bl)
                    {
                        return Visibility.Visible;
                    }
                    else
                    {
                        return Visibility.Collapsed;
                    }
                }
                else if (strP == "MainOr" && values.Length > 1)
                {
                    var bl1 = (bool)values[0];
                    var bl2 = (bool)values[1];
                    // Inverted: any of the three flags being true collapses the element. With only
                    // two values, values[2] throws and the result is Visible.
                    var bl3 = (bool)values[2];
                    if (bl1 || bl2||bl3)
                    {
                        return Visibility.Collapsed;
                    }
                    else
                    {
                        return Visibility.Visible;
                    }
                }
            }
            catch
            {
                
            }
            return Visibility.Visible;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
