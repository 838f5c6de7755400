/*
 * Two-way converters between pairs of types: alignment enums and StringAlignment, and numeric
 * types and decimal or each other. Each converter derives from the generic base, whose untyped
 * Convert checks the argument's runtime type and routes it to one of two typed overloads that the
 * subclass supplies. Each concrete class keeps one shared instance in a static field, which
 * GetInstance creates on the first call and returns on every later call.
 */
using Zenvitor.Utils.ScreenRecorder.Imaging;

using System;
using System.Drawing;
using Zenvitor.Utils.ScreenRecorder.Drawing;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    /// <summary>
    /// Subclasses supply only the two typed directions. Callers pass boxed values to the untyped
    /// Convert, which picks the direction by type, so one converter object serves both directions.
    /// </summary>
    public abstract class AbstractBindingConverter<T1, T2> : IBindingConverter
    {
        public AbstractBindingConverter()
        {
        }

        /// <summary>
        /// Dispatches on the runtime type: T1 becomes T2, T2 becomes T1, and null returns null. A
        /// boxed value must match exactly, so a short given to an int converter throws
        /// ArgumentException.
        /// </summary>
        public object Convert(object o)
        {
            // The null check must come first. A null reference fails both type tests below, so
            // without this check it would reach the ArgumentException instead of returning null.
            if (o == null)
            {
                return null;
            }

            // T1 is tested before T2, so the generic argument order decides which overload handles
            // a value that would match both types.
            if (o is T1)
            {
                return Convert((T1)o);
            }

            if (o is T2)
            {
                return Convert((T2)o);
            }

            throw new ArgumentException("Cannot handle argument of type " + o.GetType());
        }
        /// <summary>
        /// The two overloads differ only by parameter type. The casts in the untyped Convert select
        /// between them by overload resolution.
        /// </summary>
        protected abstract T2 Convert(T1 o);
        protected abstract T1 Convert(T2 o);
    }

    /// <summary>
    /// Maps Near, Center and Far to LEFT, CENTER and RIGHT and back; any other value throws
    /// NotImplementedException.
    /// </summary>
    public class HAlignmentConverter : AbstractBindingConverter<HAlignment, StringAlignment>
    {
        /// <summary>
        /// This class has a public constructor, so other instances can exist alongside this shared
        /// one. The mappings keep no per-call state, so any instance gives the same results.
        /// </summary>
        private static HAlignmentConverter uniqueInstance;
        public HAlignmentConverter()
        {
        }
        protected override HAlignment Convert(StringAlignment stringAlignment)
        {
            switch (stringAlignment)
            {
                case StringAlignment.Near:
                    return HAlignment.LEFT;
                case StringAlignment.Center:
                    return HAlignment.CENTER;
                case StringAlignment.Far:
                    return HAlignment.RIGHT;
            }
            throw new NotImplementedException("Cannot handle: " + stringAlignment);
        }
        protected override StringAlignment Convert(HAlignment horizontalAligment)
        {
            switch (horizontalAligment)
            {
                case HAlignment.LEFT:
                    return StringAlignment.Near;
                case HAlignment.CENTER:
                    return StringAlignment.Center;
                case HAlignment.RIGHT:
                    return StringAlignment.Far;
            }
            throw new NotImplementedException("Cannot handle: " + horizontalAligment);
        }
        /// <summary>
        /// Created on first request and reused afterwards.
        /// </summary>
        public static HAlignmentConverter GetInstance()
        {
            // The instance is made on the first call. Every later call returns that same object.
            if (uniqueInstance == null)
            {
                uniqueInstance = new HAlignmentConverter();
            }
            return uniqueInstance;
        }
    }

    /// <summary>
    /// Same mapping as the horizontal converter, with TOP and BOTTOM in place of LEFT and RIGHT.
    /// </summary>
    public class VAlignmentConverter : AbstractBindingConverter<VAlignment, StringAlignment>
    {
        /// <summary>
        /// This field has the same role as in the horizontal converter: it holds the instance that
        /// GetInstance shares.
        /// </summary>
        private static VAlignmentConverter uniqueInstance;
        public VAlignmentConverter()
        {
        }
        protected override VAlignment Convert(StringAlignment stringAlignment)
        {
            switch (stringAlignment)
            {
                case StringAlignment.Near:
                    return VAlignment.TOP;
                case StringAlignment.Center:
                    return VAlignment.CENTER;
                case StringAlignment.Far:
                    return VAlignment.BOTTOM;
            }
            throw new NotImplementedException("Cannot handle: " + stringAlignment);
        }
        protected override StringAlignment Convert(VAlignment verticalAligment)
        {
            switch (verticalAligment)
            {
                case VAlignment.TOP:
                    return StringAlignment.Near;
                case VAlignment.CENTER:
                    return StringAlignment.Center;
                case VAlignment.BOTTOM:
                    return StringAlignment.Far;
            }
            throw new NotImplementedException("Cannot handle: " + verticalAligment);
        }
        public static VAlignmentConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new VAlignmentConverter();
            }
            return uniqueInstance;
        }
    }

    /// <summary>
    /// The double is a fraction and the decimal a percentage: 0.25 becomes 25, and 25 becomes 0.25.
    /// </summary>
    public class DecimalDoublePercentageConverter : AbstractBindingConverter<double, decimal>
    {
        private static DecimalDoublePercentageConverter uniqueInstance;
        /// <summary>
        /// The constructor is private, so GetInstance is the only way to obtain this converter.
        /// </summary>
        private DecimalDoublePercentageConverter() { }

        /// <summary>
        /// ToDecimal keeps at most 15 significant digits of the double.
        /// </summary>
        protected override decimal Convert(double o)
        {
            // The scaling happens after conversion, in decimal arithmetic, so 0.1 becomes exactly
            // 10. ToDecimal throws OverflowException for NaN, infinity or doubles beyond decimal's
            // range.
            return System.Convert.ToDecimal(o) * 100;
        }

        protected override double Convert(decimal o)
        {
            // The scaling is done in double, so the result is the nearest double: 12.5m gives
            // 0.125 exactly, while 33.33m gives only approximately 0.3333.
            return System.Convert.ToDouble(o) / 100;
        }
        public static DecimalDoublePercentageConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new DecimalDoublePercentageConverter();
            }
            return uniqueInstance;
        }
    }

    /// <summary>
    /// This converter converts between the two types directly, with no percentage scaling.
    /// </summary>
    public class DecimalFloatConverter : AbstractBindingConverter<float, decimal>
    {
        private static DecimalFloatConverter uniqueInstance;
        private DecimalFloatConverter() { }

        protected override decimal Convert(float o)
        {
            // ToDecimal(Single) keeps at most seven significant digits, so 0.1f becomes 0.1m
            // rather than the float's exact binary value.
            return System.Convert.ToDecimal(o);
        }

        protected override float Convert(decimal o)
        {
            // The decimal is rounded to the nearest float, so extra digits are lost: 1.23456789m
            // comes back as about 1.234568.
            return System.Convert.ToSingle(o);
        }
        public static DecimalFloatConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new DecimalFloatConverter();
            }
            return uniqueInstance;
        }
    }

    public class DecimalIntConverter : AbstractBindingConverter<int, decimal>
    {
        private static DecimalIntConverter uniqueInstance;
        private DecimalIntConverter() { }

        /// <summary>
        /// Every int is represented exactly in decimal, so this direction never loses precision.
        /// </summary>
        protected override decimal Convert(int o)
        {
            return System.Convert.ToDecimal(o);
        }

        protected override int Convert(decimal o)
        {
            return System.Convert.ToInt16(o);
        }
        public static DecimalIntConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new DecimalIntConverter();
            }
            return uniqueInstance;
        }
    }

    /// <summary>
    /// int is T1 here, so an int input returns a float and a float input returns an int.
    /// </summary>
    public class FloatIntConverter : AbstractBindingConverter<int, float>
    {
        private static FloatIntConverter uniqueInstance;
        private FloatIntConverter() { }

        /// <summary>
        /// The int widens to float implicitly. Magnitudes above 2^24 may round, so 16777217 becomes
        /// 16777216.
        /// </summary>
        protected override float Convert(int o)
        {
            return o;
        }

        /// <summary>
        /// The cast truncates toward zero: 2.9 gives 2 and -2.9 gives -2.
        /// </summary>
        protected override int Convert(float o)
        {
            return (int)o;
        }

        /// <summary>
        /// GetInstance follows the same pattern as the other converters: the private constructor
        /// means this lazily created instance is the only one.
        /// </summary>
        public static FloatIntConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new FloatIntConverter();
            }
            return uniqueInstance;
        }
    }

}
