/*
 * Computes pixel lengths for sliders and progress bars from a multi-binding of doubles. Convert
 * hands the "NewSliderFore" parameter to a fixed-length two-piece mapping and otherwise scales
 * values[3] by (values[0]-values[2])/(values[1]-values[2]), adding 4 for "PlayerProgress". Any
 * cast or index failure is swallowed and the result is a boxed int 0.
 */
using System;
using System.Windows;
using System.Windows.Data;
using Zenvitor.LightEditorPro;

namespace Zenvitor.LightEditorPro.Converters
{
    class PercentValueConverter : IMultiValueConverter
    {
        #region IMultiValueConverter

        /// <summary>
        /// Parses the mode from the parameter and then maps bound doubles to a length in pixels.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if (parameter as string == "NewSliderFore")
                {
                    return ConvertNewSliderFore(values);
                }

                // Each item must be a boxed double; an int fails the unboxing cast and the result
                // falls to 0.
                double max = (double)values[0];
                double min = (double)values[1];
                double endPoint = (double)values [2];
                double length = (double)values[3];

                // For example max 10, min 20, endPoint 0 and length 300 give 300 * (10 - 0) / (20 - 0) =
                // 150. When min equals endPoint, double division yields Infinity or NaN rather
                // than throwing.
                var r = length * (max - endPoint) / (min - endPoint);
                if (parameter as string == "PlayerProgress")
                {
                    var offest = 4.0; //拖动按钮宽度的一半
                    r += offest;
                }
                return r;
            }
            catch
            {
            }
            return 0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        #endregion

        #region private method
        private double ConvertNewSliderFore(object[] values)
        {
            double max = (double)values[0];
            double min = (double)values[1];
            double endPoint = (double)values[2];

            // The same ratio as in Convert, here without a length item in the bound values.
            var p = (max - endPoint) / (min - endPoint);

            double length = 318;
            // Two linear pieces meet at p=0.5: below it the length grows by 318*1.236 per unit of
            // p, reaching 196.524; above it by 318*0.764 per unit, reaching 318 at p=1. Example
            // p=0.25 gives 98.262 and p=0.75 gives 196.524 + 60.738 = 257.262.
            double firstHalfLength = p > 0.5 ? length * 0.618 : length * p * 1.236;
            double secondHalfLength = p > 0.5 ? (length * p - length * 0.5) * 0.764 : 0;
            return firstHalfLength + secondHalfLength;
        }
        #endregion
    }
}
