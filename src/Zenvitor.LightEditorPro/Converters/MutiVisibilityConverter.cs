/*
 * Turns two to four bound values into a Visibility, choosing the rule by the string passed as the
 * converter parameter. Convert tests the parameter against each keyword in turn, and a matching
 * branch casts the values it needs and returns Visible or Collapsed. A branch whose length guard
 * fails returns nothing, so control runs past the remaining checks, none of which can also match.
 * An unmatched parameter, a failed guard, or a cast or index error caught by the empty catch all
 * end at the final return, so the default result is Visible. ConvertBack gives no reverse mapping.
 */
using System;
using System.Windows;
using System.Windows.Data;
using Zenvitor.LightEditorPro;

namespace Zenvitor.LightEditorPro.Converters
{
    class MutiVisibilityConverter : IMultiValueConverter
    {
        #region IMultiValueConverter

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // v is null when the parameter is not a string, and then no keyword matches and the
            // result is Visible.
            var v = parameter as string;
            try
            {
                //或之间比对，满足其中之一即可

                if (v == "Or")
                {
                    // Values are unboxed straight to bool, so an item that is not a bool, such as
                    // an unset binding value, throws InvalidCastException; the catch swallows it
                    // and the method returns Visible.
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        if (b1 || b2)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                //与之间比对，均需满足才可
                if (v == "And")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        if (b1 && b2)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                //主面板按钮区域 与
                if (v == "MainAnd")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        if (b1 && b2)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                //主面板按钮区域 或
                if (v == "MainOr")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        // The inverse of "Or": Visible only when both flags are false, e.g.
                        // false,false gives Visible and true,false gives Collapsed.
                        if (b1 || b2)
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                        else
                        {
                            return System.Windows.Visibility.Visible;
                        }
                    }
                }

                if (v == "TranlateRecordProgresss")
                {
                    if (values.Length > 1)
                    {
                        int b1 = (int)values[0];
                        int b2 = (int)values[1];
                        int b3 = (int)values[2];

                        // Visible when values[0] is below 30, or exactly 30 with values[1] below
                        // 100, and values[2] is 0 or at least 2. Example 30, 50, 0 gives Visible;
                        // 30, 100, 0 gives Collapsed; 10, 0, 1 gives Collapsed.
                        if ((b1 < 30 || (b1 == 30 && b2 < 100)) && b3 >= 0 && b3 != 1)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "TranlateRecordProgresssFail")
                {
                    if (values.Length > 0)
                    {
                        int b1 = (int)values[0];
                        int b2 = (int)values[1];

                        // Visible for any negative values[0] except when values[1] is exactly -40,
                        // e.g. -1,-40 gives Collapsed and -1,0 gives Visible.
                        if ((b1 < 0) && (b2 != -40))
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "NoSubtitleArea")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        // Visible only when the first flag is true and the second false.
                        if (b1 && !b2)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "NoSubtitleArea2")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        // Collapsed only when both flags are true, so this is the negation of
                        // "And".
                        if (b1 && b2)
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                        else
                        {
                            return System.Windows.Visibility.Visible;
                        }
                    }
                }

                //字幕编辑 提示
                if (v == "SubtitleTip")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0]; //操作选中字幕
                        bool b2 = (bool)values[1]; //字幕面板
                        // values[2] counts as empty only when it is null or its string form is
                        // empty; any other value, including 0, counts as non-empty.
                        bool b3 = System.Convert.ToString(values[2] ?? "") == ""; //当前字幕面板显示的行号
                        bool bTip = false;

                        // Taken together, the tip shows whenever values[2] is empty and either
                        // values[0] is false or values[1] is true; with values[2] empty, only
                        // values[0] true and values[1] false hides it.
                        if (b1 && b2 && b3)
                        {
                            //显示提示 选中且在字幕面板 且空字幕区域
                            bTip = true;
                        }
                        else if(!b1 && b3)
                        {
                            bTip = true;
                        }

                        if (bTip)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "SubtitleTrackTip")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0]; //操作选中字幕
                        // values[1] is not read here, but values[2] is, so the binding still
                        // supplies three values.
                        bool b3 = System.Convert.ToString(values[2] ?? "") == ""; //当前字幕面板显示的行号
                        bool bTip = false;

                        if (b1 && b3)
                        {
                            bTip = true;
                        }

                        if (bTip)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "RecordEdit")
                {
                    if (values.Length > 1)
                    {
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        // Same rule as "NoSubtitleArea": Visible only for true then false.
                        if (b1 && !b2)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                // 获取播放当前视频控件Visible
                // 规则（必有有视频，非播放中）
                if (parameter as string == "PlayVisibility" && values.Length > 3)
                {
                    // 有无视频
                    if (values[0] is bool haveVideo && !haveVideo)
                    {
                        // Pattern matches are used instead of casts, so a values[0] or values[1]
                        // that is not a bool skips its check instead of throwing.
                        return Visibility.Collapsed;
                    }

                    // 当前播放状态
                    if (values[1] is bool isPlaying && isPlaying)
                    {
                        return Visibility.Collapsed;
                    }

                    // 当前素材空格
                    if (values[2] is System.Windows.Visibility output1 && values[3] is System.Windows.Visibility output2)
                    {
                        // With both items Visibility values, values[2] passes through only while
                        // values[3] is Collapsed, e.g. Hidden, Collapsed gives Hidden and Visible,
                        // Hidden gives Collapsed. If either item is not a Visibility this branch
                        // returns nothing and the method ends at Visible.
                        return output2 == System.Windows.Visibility.Collapsed ? output1 : System.Windows.Visibility.Collapsed;
                    }
                }

                //删除录制视频片段可用判断
                if (v == "RecordDel")
                {
                    // Needs at least four items with values[3] a bool; values[2] is then unboxed
                    // to Visibility.
                    if (values.Length > 1 && values[3] is bool)
                    {
                        Console.WriteLine("~~~~");
                        bool b1 = (bool)values[0];
                        bool b2 = (bool)values[1];

                        var vv = (System.Windows.Visibility)values[2];
                        bool bedit = (bool)values[3];

                        // Visible only when values[0] is true, values[1] false, values[2]
                        // Collapsed and values[3] false.
                        if (b1 && !b2 && vv == System.Windows.Visibility.Collapsed && !bedit)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                //屏幕录制历史Visible
                if (v == "RecordHistory")
                {
                    if (values.Length > 0)
                    {
                        // A single int is enough here; only 0 gives Visible, and any negative or
                        // positive count gives Collapsed.
                        int b1 = (int)values[0];

                        if (b1 == 0)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                if (v == "ComboxItem")
                {
                    if (values.Length > 1)
                    {
                        // Nulls become empty strings and an empty first value never shows, so two
                        // nulls compare as not matching.
                        var first = (values[0] ?? "").ToString();
                        var second = (values[1] ?? "").ToString();

                        if (!string.IsNullOrEmpty(first) && first == second)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }

                // 与上个转换器相反
                if (v == "ComboxItem2")
                {
                    if (values.Length > 1)
                    {
                        var first = (values[0] ?? "").ToString();
                        var second = (values[1] ?? "").ToString();

                        // The exact complement of "ComboxItem" for the same inputs.
                        if (string.IsNullOrEmpty(first) || first != second)
                        {
                            return System.Windows.Visibility.Visible;
                        }
                        else
                        {
                            return System.Windows.Visibility.Collapsed;
                        }
                    }
                }
            }
            catch
            {
            }
            // Reached for unknown parameters, failed length guards and any swallowed exception.
            return System.Windows.Visibility.Visible;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        #endregion

    }
}
