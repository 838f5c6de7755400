/*
 * Two WPF multi-value converters that turn bound values into layout values, visibility, labels or
 * display text. MutiToValueConverter checks the parameter string against a chain of if-blocks.
 * Each block reads values by index with unchecked casts and returns from the first branch that
 * matches. Any exception is swallowed and ends at a shared Visibility.Visible result.
 * ComboxMutiToValueConverter handles only the "comboxItem" parameter: it switches on the second
 * value's text to format the first value as a crop ratio, font family, font size or language
 * prompt, and otherwise falls back to the first value. Neither converter converts back.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using EAspectRatio = Zenvitor.LightEditorPro.CropRatio;

namespace Zenvitor.LightEditorPro.Converters
{

    /// <summary>
    /// Picks a result by parameter from two or more bound values; most branches return
    /// Collapsed/Visible, zero/non-zero thickness, or corner radius. Unmatched parameters, too few
    /// values and cast errors all fall through to Visible.
    /// </summary>
    class MutiToValueConverter : IMultiValueConverter
    {

        /// <summary>
        /// Bound values can arrive as DependencyProperty.UnsetValue while bindings are still
        /// resolving, so the bool casts throw and the catch yields Visible until real values
        /// arrive.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {

            // A parameter that is not a string becomes null, matches no branch, and gets Visible.
            var type = parameter as string;
            try
            {


                // Examples: (false, true) gives Collapsed, while (true, true) and (false, false)
                // both give Visible.
                if (type == "OpenXVip")
                {
                    // With fewer than two values this block is skipped and the later checks cannot
                    // match, so the result is Visible.
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        // Visible when the first flag is set or the second is clear.
                        if (value1 || !value2)
                        {
                            return Visibility.Visible;
                        }
                        return Visibility.Collapsed;
                    }


                }
                // Only (true, true) is Visible; (true, false) and (false, true) both collapse.
                if (type == "OpenXSVip")
                {
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 && value2)
                        {
                            return Visibility.Visible;
                        }
                        return Visibility.Collapsed;
                    }

                }
                // When the guard fails, this branch and the radius branches still return
                // Visibility.Visible from the shared fallback, not a Thickness or CornerRadius.
                if (type == "BorderThickness")
                {
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        // Either flag set removes the 15-pixel margin; this and the radius
                        // branches below share that rule.
                        if (value1 || value2)
                        {
                            return new Thickness(0);
                        }
                        return new Thickness(15);
                    }


                }
                // Both flags false gives a radius of 11 on all four corners.
                if (type == "MainBorderCornerRadius")
                {
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 || value2)
                        {
                            return new CornerRadius(0);
                        }
                        return new CornerRadius(11);
                    }

                }
                if (type == "MainTopBorderCornerRadius")
                {
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 || value2)
                        {
                            return new CornerRadius(0);
                        }
                        // Only the top corners are rounded so the piece joins flush with content
                        // below.
                        return new CornerRadius(11, 11, 0, 0);
                    }

                }
                // Only one flag is read here, so a single bound value is enough; false gives 15 on
                // every side.
                if (type == "MainBorderThickness")
                {
                    if (values.Length > 0)
                    {
                        var value1 = (bool)values[0];
                        if (value1)
                        {
                            return new Thickness(0);
                        }
                        return new Thickness(15, 15, 15, 15);
                    }


                }
                // CornerRadius takes topLeft, topRight, bottomRight, bottomLeft, so only the
                // bottom-right corner is rounded.
                if (type == "ListBorderCornerRadius")
                {
                    if (values.Length > 1)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 || value2)
                        {
                            return new CornerRadius(0);
                        }
                        return new CornerRadius(0, 0, 11, 0);
                    }

                }
                // The guard checks for one value but two are read; a single value throws and ends
                // up Visible.
                if (type == "topHeight")
                {
                    if (values.Length > 0)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 || value2)
                        {
                            return new Thickness(0);
                        }
                        // Thickness takes left, top, right, bottom, so the top margin is 1 while
                        // the other sides are 15.
                        return new Thickness(15, 1, 15, 15);
                    }

                }
                if (type == "OperateProcess")
                {
                    if (values.Length > 0)
                    {
                        // Convert.ToInt32 rounds fractional doubles to the nearest even integer,
                        // so 2.5 becomes 2 and 3.5 becomes 4. A null value becomes 0 and so takes
                        // the zero branch.
                        var value1 = System.Convert.ToInt32(values[0]);
                        var value2 = System.Convert.ToInt32(values[1]);
                        // A zero denominator returns the int 0 instead of dividing; otherwise a
                        // fraction such as 3/4 = 0.75. The same one-value guard applies.
                        if (value1 == 0 || value2 == 0)
                        {
                            // The zero case returns a boxed int, while the other path returns a
                            // double, so the boxed type depends on the input.
                            return 0;
                        }
                        // Multiplying by 1.0 forces floating-point division; integer division
                        // would turn 3 and 4 into 0.
                        return (value1 * 1.0) / value2;
                    }

                }
                if (type == "OperateEndAngle")
                {
                    if (values.Length > 0)
                    {
                        // Requires a boxed double; any other type throws and gives Visible.
                        var value1 = (double)values[0];
                        // Only exactly 0.0 collapses; any other value, including a negative one,
                        // shows the element.
                        if (value1 == 0)
                        {
                            return Visibility.Collapsed;
                        }
                        return Visibility.Visible;
                    }

                }
                if (type == "Volumn")
                {
                    if (values.Length > 0)
                    {
                        var value1 = System.Convert.ToDouble(values[0]);
                        // At zero volume the label offers unmuting; any other level shows the
                        // volume label.
                        if (value1 == 0)
                        {
                            return Localization.Localization.Get("CancelMute");
                        }

                        return Localization.Localization.Get("Volume");
                    }

                }
                // The result is a boxed bool, but any failure still returns Visibility.Visible
                // rather than false.
                if (type == "And")
                {
                    if (values.Length > 0)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        if (value1 && value2)
                        {
                            return true;
                        }
                       return false;
                    }

                }
                // Three values are read. (true, false, false) gives true, while (true, true,
                // false) and (false, false, false) give false.
                if (type == "OrBoolsReverse")
                {
                    if (values.Length > 0)
                    {
                        var value1 = (bool)values[0];
                        var value2 = (bool)values[1];
                        var value3 = (bool)values[2];
                        if (value1 && !(value2 || value3))
                        {
                            return true;
                        }
                        return false;
                    }

                }

                // Exactly two doubles give a clip at the origin, so 200 and 100 give Rect(0, 0,
                // 200, 100). Unlike the other branches, a mismatch never reaches the Visible
                // fallback.
                if (type == "gridClip")
                {
                    if (values.Length == 2)
                    {
                        if (values[0] is double width && values[1] is double height)
                        {
                            return new Rect(0, 0, width, height);
                        }
                    }

                    // For gridClip, UnsetValue lets the target keep its default when the sizes are
                    // not both doubles.
                    return DependencyProperty.UnsetValue;
                }


            }
            catch
            {

            }
            // Reached for an unmatched parameter, a failed length guard, or any exception
            // swallowed above.
            return Visibility.Visible;
        }

        /// <summary>
        /// No reverse conversion; null is returned whatever the input.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }
    }


    /// <summary>
    /// Formats combo box items by kind, given as the second value; unmatched kinds and errors show
    /// the first value as it stands.
    /// </summary>
    class ComboxMutiToValueConverter : IMultiValueConverter
    {
        /// <summary>
        /// Any parameter other than "comboxItem" skips straight to the fallback, which returns the
        /// first value.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var type = parameter as string;
            try
            {
                if (type == "comboxItem")
                {
                    // A null second value becomes an empty string, matches no case, and leads to
                    // the first-value fallback.
                    var value2 = (values[1] ?? "").ToString();
                    switch (value2)
                    {
                        case "CropRatio":
                            // Comparing enum names as text lets either the CropRatio value or its
                            // name string match; both S16_9 and "S16_9" give "16:9".
                            var value = (values[0]??"").ToString();
                            if (value == EAspectRatio.Original.ToString())
                            {
                                return Localization.Localization.Get("OriginalScale");
                            }
                            else if (value == EAspectRatio.S16_9.ToString())
                            {
                                return "16:9";
                            }
                            else if (value == EAspectRatio.S9_16.ToString())
                            {
                                return "9:16";
                            }
                            else if (value == EAspectRatio.S1_1.ToString())
                            {
                                return "1:1";
                            }
                            else if (value == EAspectRatio.Free.ToString())
                            {
                                return Localization.Localization.Get("FreeScale");
                            }
                            else
                            {
                                // Ratio text that names no known member is shown unchanged.
                                return value;
                            }
                        case "FontFamily":
                            // This inner try keeps a failure in the language lookup from reaching
                            // the outer catch, so the raw-name path below still runs.
                            try
                            {
                                // For a non-English UI, the family name localized to that language
                                // is preferred when the font provides one.
                                var font = values?[0] as FontFamily;
                                var currentLang = Localization.Localization.Instance.CurLangInfo
                                    .LanguageName;
                                if (!string.Equals(currentLang, "en", StringComparison.OrdinalIgnoreCase))
                                {
                                    var familyName = font?.FamilyNames;
                                    // The IETF tag is wrapped as an XmlLanguage because
                                    // FamilyNames is keyed by XmlLanguage, not by plain strings.
                                    var language = System.Windows.Markup.XmlLanguage.GetLanguage(
                                        DisplaySystemFontFamily.GetIetfLanguageTag(
                                            currentLang));
                                    // Comparing with true treats a null font or null name
                                    // dictionary as no match.
                                    if (familyName?.ContainsKey(language) == true)
                                    {
                                        return familyName[language];
                                    }
                                }
                            }
                            catch
                            {
                                // ignored
                            }

                            // if specified language is english or not support
                            var str = System.Convert.ToString(
                                values?.FirstOrDefault());
                            // A name containing '#' goes to the font-name helper rather than being
                            // shown raw.
                            if (str.Split('#').Count() > 1)
                            {
                                // A single '#' already gives two parts after Split, so any name
                                // containing one is passed to GetFontNameSingle.
                                return DisplaySystemFontFamily.Instance.GetFontNameSingle(str);
                            }
                            // Convert.ToString turns a null first value into an empty string, so
                            // an unset font shows as blank.
                            return System.Convert.ToString(
                                values?.FirstOrDefault());
                        case "FontSize":
                            // A value of 14 shows as "14px"; a null value shows as "px" alone.
                            var value3 = (values[0] ?? "").ToString();
                            return value3 + "px";
                        case "ComboBoxLangSelectTip":
                            // A fixed prompt string appears while no language is selected; once
                            // one is chosen, the selected value is returned unchanged.
                            if (values[0]==null)
                            {
                                return "请选择添加字幕语言";
                            }
                            return values[0];
                        default:
                            break;
                    }
                }


            }
            catch
            {

            }
            // The fallback returns the first value as it stands, or an empty string when the array
            // holds no values.
            if (values.Count()>0)
            {
                return values[0];
            }
            return "";
        }

        /// <summary>
        /// Reverse conversion is not supported; null is returned for any input.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
