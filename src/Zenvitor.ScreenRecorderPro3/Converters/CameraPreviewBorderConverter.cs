/*
 * Computes layout values for a camera preview frame from a multi-binding, and the string converter
 * parameter picks the calculation: a corner radius, margins for a close button and a flip button
 * placed on a circular or rectangular frame, or a height or width. values[0] carries the shape,
 * matched as the string Circle or Rectangle and, in some branches, by a ToString of 0 or 1.
 * values[1] and values[2] carry sizes as boxed doubles. A failed cast or index is swallowed and
 * gives null, as does an unknown parameter or shape.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;


namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class CameraPreviewBorderConverter:IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if ((parameter as string) == "BorderCornerRadius")
                {
                    if (values.Length > 2)
                    {
                        if ((values[0] as string) == "Circle"||(values[0]).ToString()=="0")
                        {
                            double width = (double)values[1];
                            double height= (double)values[2];
                            // Every corner gets a radius of half the width, which rounds a square
                            // preview into a circle; e.g. width 200 gives radius 100.
                            return new CornerRadius(width / 2);
                        } 
                        else if ((values[0] as string) == "Rectangle" || (values[0]).ToString() == "1")
                        {
                            return new CornerRadius(0);
                        }
                    }
                }
                else if ((parameter as string) == "CloseButtonMargin")
                {
                    if (values.Length > 0)
                    {
                        // Only the string Circle matches here, not 0. With fewer than three values
                        // the indexing below throws, and the catch returns null.
                        if ((values[0] as string) == "Circle")
                        {
                            double width = (double)values[1] / 2;
                            double height= (double)values[2] / 2;
                            double x = 0.5;
                            double y = 0.866;
                            // x and y are cos 60° and sin 60°, which puts the button at the 60°
                            // point on the rim. Width 200 gives r = 100, distancex = 100 - 50 = 50
                            // and distancey = 100 - 86.6 = 13.4, so the margin is (0, 16.4, 53, 0)
                            // after the 3-pixel inset.
                            double distancex = width - width * x;
                            double distancey = width - width * y;
                            return new Thickness(0, distancey+3, distancex+3, 0);
                        }
                        else if ((values[0] as string) == "Rectangle")
                        {
                            return new Thickness(0, 1, 2.5, 0);
                        }
                    }
                }
                else if ((parameter as string) == "LefRightFlipButtonMargin")
                {
                    if (values.Length > 0)
                    {
                        if ((values[0] as string) == "Circle")
                        {
                            double radius = (double)values[1] / 2;
                            double zoomWidth = (double)values[1];
                            // The angle is twice asin(43 / full width), in degrees, plus 30. E.g.
                            // width 200 gives asin(0.215) ≈ 12.4°, so degree ≈ 54.8; with radius
                            // 100 the margin is about (0, 45.4, 21.3, 0).
                            double degree = Math.Asin(43 / zoomWidth) / Math.PI * 180 * 2 + 30;
                            double sin = Math.Sin(degree * Math.PI / 180);
                            double cos = Math.Cos(degree * Math.PI / 180);
                            return new Thickness(0, radius - radius * cos +3, radius - radius * sin +3, 0);
                        }
                        else if ((values[0] as string) == "Rectangle")
                        {
                            return new Thickness(0, 32.5, 2.5, 0);
                        }
                    }
                }else if((parameter as string) == "Height")
                {
                    if (values.Length > 0)
                    {
                        return (double)values[0];
                    }
                }else if((parameter as string) == "Width")
                {
                    if (values.Length > 0)
                    {
                        // Shape 0 selects values[1] and anything else selects values[2], each
                        // widened by 2; e.g. shape 0 with values[1] = 200 gives 202.
                        if((values[0].ToString())=="0")
                            return (double)values[1] + 2;
                        else
                        {
                            return (double)values[2] + 2;
                        }
                    }
                }
            }
            catch
            {

            }

            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
