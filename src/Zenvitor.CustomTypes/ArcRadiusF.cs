using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

namespace Zenvitor.CustomTypes
{
    /// <summary>
    /// The radius of each corner of a rounded rectangle; zero leaves that corner square.
    /// </summary>
    [TypeConverter(typeof(ArcRadiusFConverter))]
    public struct ArcRadiusF
    {
        public static readonly ArcRadiusF Empty = new ArcRadiusF();

        public ArcRadiusF(float all) : this(all, all, all, all)
        {
        }

        public ArcRadiusF(float leftTop, float rightTop, float leftBottom, float rightBottom)
        {
            LeftTop = leftTop;
            RightTop = rightTop;
            LeftBottom = leftBottom;
            RightBottom = rightBottom;
        }

        public float LeftTop { get; }
        public float RightTop { get; }
        public float LeftBottom { get; }
        public float RightBottom { get; }

        /// <summary>
        /// True when no corner is rounded.
        /// </summary>
        public bool IsEmpty
        {
            get { return LeftTop == 0 && RightTop == 0 && LeftBottom == 0 && RightBottom == 0; }
        }
    }

    /// <summary>
    /// Reads and writes the designer's text form "leftTop,rightTop,leftBottom,rightBottom"; a
    /// single value sets all four corners.
    /// </summary>
    public class ArcRadiusFConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (!(value is string text))
            {
                return base.ConvertFrom(context, culture, value);
            }

            culture = culture ?? CultureInfo.CurrentCulture;
            float[] values = text.Split(culture.TextInfo.ListSeparator[0])
                .Select(v => float.Parse(v.Trim(), culture)).ToArray();
            switch (values.Length)
            {
                case 1:
                    return new ArcRadiusF(values[0]);
                case 4:
                    return new ArcRadiusF(values[0], values[1], values[2], values[3]);
                default:
                    throw new ArgumentException("Expected one or four radii: " + text, nameof(value));
            }
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is ArcRadiusF radius)
            {
                culture = culture ?? CultureInfo.CurrentCulture;
                return string.Join(culture.TextInfo.ListSeparator + " ",
                    new[] { radius.LeftTop, radius.RightTop, radius.LeftBottom, radius.RightBottom }.Select(v => v.ToString(culture)));
            }

            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
