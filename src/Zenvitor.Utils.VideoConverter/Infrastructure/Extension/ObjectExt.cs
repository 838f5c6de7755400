/*
 * Extension helpers for choosing values, converting types, constructing objects by reflection,
 * serialization, dumping members as text, converting colors to and from hex strings in ARGB and
 * ABGR order, painting solid-color images and releasing COM objects. The methods share no state
 * and need no call order. CastTo sends IConvertible values through ConvertTo, CreateInstance<T>
 * delegates to the Type overload, and the short CreateImage overload delegates to the full one.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using System.Drawing;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    internal static class ObjectExt
    {
        public static T IfThen<T>(this T obj, bool isTrue, T valueIfTrue)
        {
            // obj is returned unchanged unless isTrue holds.
            return isTrue ? valueIfTrue : obj;
        }
        public static T IfThen<T>(this T obj, bool isTrue, T valueIfTrue, T valueIfFalse)
        {
            // obj is ignored here; the result depends only on isTrue.
            return isTrue ? valueIfTrue : valueIfFalse;
        }
        public static T IfDefaultThen<T>(this T obj, T valueIfDefault)
        {
            // Uses static object.Equals against default(T), so 0.IfDefaultThen(5) gives 5 and a
            // null string is replaced, while an empty string counts as not default.
            return IfThen(obj, Equals(obj, default(T)), valueIfDefault);
        }
        public static T IfDefaultThen<T>(this T obj, T valueIfDefault, T valueIfNotDefault)
        {
            return IfThen(obj, Equals(obj, default(T)), valueIfDefault, valueIfNotDefault);
        }
        /// <summary>
        /// <para><code>dynamic >> T</code></para>
        /// <para>
        /// <code><![CDATA[
        /// object v1 = 3.14d;
        /// double v2 = v1.CastTo(default(double)); //v2 == 3.14
        /// ]]>
        /// </code>
        /// </para>
        /// </summary>
        public static T CastTo<T>(this object obj, T sample)
        {
            // sample only fixes T. A boxed int 3 with sample default(double) converts to 3.0
            // through ConvertTo; values that are not IConvertible take a plain cast, which throws
            // if the runtime type does not match.
            return obj is IConvertible ? (obj as IConvertible).ConvertTo<T>() : (T)obj;
        }
        /// <summary>
        /// <para><code>IEnumerable >> IEnumerable<T></code></para>
        /// <para>
        /// <code><![CDATA[
        /// List<object> list = new List<object>() { 1, 2, 3 };
        /// IEnumerable<int> enumerable = list.CastEachTo(default(int)); //1, 2, 3
        /// ]]>
        /// </code>
        /// </para>
        /// </summary>
        public static IEnumerable<T> CastEachTo<T>(this IEnumerable obj, T sample)
        {
            // Cast<T> is lazy and does no conversion, so a boxed int in the source throws
            // InvalidCastException for T = long, but only when the sequence is enumerated.
            return obj.Cast<T>();
        }
        /// <summary>
        /// <para><code>string >> enum</code></para>
        /// <para>
        /// <code><![CDATA[
        /// string str = TextAlignment.Center.ToString();
        /// TextAlignment textAlign = str.ToEnum<TextAlignment>(); //TextAlignment.Center;
        /// ]]>
        /// </code>
        /// </para>
        /// </summary>
        public static T ToEnum<T>(this string obj)
        {
            // Enum.Parse is case-sensitive, accepts numeric strings and comma-separated flag
            // names, and throws on null, empty or unknown input.
            return (T)Enum.Parse(typeof(T), obj);
        }
        public static T ToEnum<T>(this string obj, T defaultValue)
        {
            try
            {
                // Every failure yields defaultValue, including a T that is not an enum.
                return ToEnum<T>(obj);
            }
            catch
            {
                return defaultValue;
            }
        }

        public static T ConvertTo<T>(this IConvertible convertibleValue)
        {
            if (convertibleValue == null)
            {
                // A null input gives default(T), so int? yields null and int yields 0.
                return default(T);
            }
            if (!typeof(T).IsGenericType)
            {
                // Non-generic targets go straight to Convert.ChangeType, so "42" becomes 42 for
                // int and "abc" throws FormatException.
                return (T)Convert.ChangeType(convertibleValue, typeof(T));
            }
            else
            {
                Type genericTypeDefinition = typeof(T).GetGenericTypeDefinition();
                if (genericTypeDefinition == typeof(Nullable<>))
                {
                    // For int? the value is converted to int, and the boxed int then unboxes into
                    // int?.
                    return (T)Convert.ChangeType(convertibleValue, Nullable.GetUnderlyingType(typeof(T)));
                }
            }
            // Generic targets other than Nullable<> cannot be converted and end here.
            throw new InvalidCastException(string.Format("Invalid cast from type \"{0}\" to type \"{1}\".",
                    convertibleValue.GetType().FullName, typeof(T).FullName));
        }

        public static T CreateInstance<T>(params object[] parameters)
        {
            // A value-type T makes this cast throw when the Type overload returns null.
            return (T)typeof(T).CreateInstance(parameters);
        }

        public static object CreateInstance(this Type type, params object[] parameters)
        {
            if (type != null)
            {
                // A lone null argument arrives as a null array and is treated as zero arguments.
                parameters = parameters ?? new object[]
                {
                };
                try
                {
                    Type[] cast = parameters.Select(delegate (object o)
                    {
                        // A null argument has no runtime type, so it is matched as object in the
                        // exact lookup.
                        Type result = o == null ? null : o.GetType();
                        return result ?? typeof(object);
                    }).ToArray<Type>();
                    // The first attempt looks for a public or non-public constructor whose
                    // parameters match the argument types exactly.
                    ConstructorInfo constructorInfo = type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, Type.DefaultBinder, cast, null);
                    if (constructorInfo != null)
                    {
                        return constructorInfo.Invoke(parameters);
                    }
                }
                catch
                {
                }
                // The second attempt tries every constructor with the same number of parameters
                // and keeps the first that does not throw.
                try
                {
                    ConstructorInfo[] array = (from ctor in type.GetConstructors(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                                               where !string.Equals(ctor.Name, ".cctor", StringComparison.OrdinalIgnoreCase)
                                               select ctor).ToArray<ConstructorInfo>();
                    object value = (from ctor in array
                                    where ctor.GetParameters().Length == parameters.Length
                                    select ctor).Select(delegate (ConstructorInfo ctor)
                                    {
                                        try
                                        {
                                            return ctor.Invoke(parameters);
                                        }
                                        catch
                                        {
                                        }
                                        return null;
                                    }).FirstOrDefault(o => o != null);
                    if (value != null)
                    {
                        return value;
                    }
                    // The last attempt ignores the given arguments and calls other-arity
                    // constructors with all-null arguments. Reflection passes default values for
                    // value-type parameters, so arguments {1} against a (string, int) constructor
                    // call it with (null, 0).
                    value = (from ctor in array
                             where ctor.GetParameters().Length != parameters.Length
                             select ctor).Select(delegate (ConstructorInfo ctor)
                             {
                                 try
                                 {
                                     return ctor.Invoke(new object[ctor.GetParameters().Length]);
                                 }
                                 catch
                                 {
                                 }
                                 return null;
                             }).FirstOrDefault(o => o != null);
                    if (value != null)
                    {
                        return value;
                    }
                }
                catch
                {
                }
            }
            // null is returned for a null type or when all three attempts fail.
            return null;
        }
        public static void AddValue<T>(this SerializationInfo info, Expression<Func<T>> propertyExpression)
        {
            // The expression is compiled and run on each call to read the current value, which is
            // stored under the name ExtractPropertyName derives from it.
            info.AddValue(propertyExpression.ExtractPropertyName(), propertyExpression.Compile()());
        }

        public static T DeepClone<T>(this T @object)
        {
            // null is returned as default(T) before the serializability check.
            if (@object == null) { return default(T); }
            // Only the static type T is checked, not the runtime type of the object.
            if (!typeof(T).IsSerializable) { throw new ArgumentException("The type must be serializable.", nameof(@object)); }
            try
            {
                using (Stream stream = new MemoryStream()) {
                    BinaryFormatter formatter = new BinaryFormatter();
                    formatter.Serialize(stream, @object);
                    // The stream is rewound to the start so deserialization reads the bytes just
                    // written.
                    stream.Position = 0;
                    // The result is a separate object graph rebuilt from the bytes, not the same
                    // instances.
                    return (T)formatter.Deserialize(stream); }
            }
            catch { throw; }
        }
        public static string AllToString(this object @object)
        {
            // Indexers are excluded because GetValue cannot read them without index arguments.
            PropertyInfo[] properties = @object.GetType().GetProperties().Where(info => info.GetIndexParameters().Length == 0).ToArray();
            FieldInfo[] fields = @object.GetType().GetFields();
            // n is the longest member name. With names Id and Title, n = 5 and every name is
            // padded with dots to 29 characters, so the values line up.
            int n = Math.Max((properties.Length == 0 ? 0 : properties.Max((PropertyInfo info) => info.Name.Length)), (fields.Length == 0 ? 0 : fields.Max((FieldInfo info) => info.Name.Length)));
            // Properties and fields are merged and sorted case-insensitively on the whole line,
            // then joined with newlines.
            return string.Join(Environment.NewLine, (from s in properties.Select((PropertyInfo info) => string.Format("{0}{1}", info.Name.PadRight(n + 24, '.'), info.GetValue(@object))).Concat(fields.Select((FieldInfo info) => string.Format("{0}{1}", info.Name.PadRight(n + 24, '.'), info.GetValue(@object))))
                                                     select s).OrderBy(s => s, StringComparer.OrdinalIgnoreCase).ToArray());
        }
        public static string ToArgbString(this Color color, string prefix = "#")
        {
            // Color.FromArgb(128, 255, 0, 0) gives "#80FF0000".
            return string.Format("{4}{0:X2}{1:X2}{2:X2}{3:X2}", color.A, color.R, color.G, color.B, prefix);
        }

        public static Color FromArgbString(this string strColor, string prefix = "#")
        {
            if (string.IsNullOrWhiteSpace(strColor))
            {
                return Color.Empty;
            }
            try
            {
                // TrimStart removes any leading characters found in prefix, not the prefix as one
                // string. The remaining hex digits are parsed by ColorTranslator.FromHtml, and any
                // parse failure gives Color.Empty.
                return ColorTranslator.FromHtml("#" + strColor.Trim().TrimStart(prefix.ToCharArray()).Trim());
            }
            catch
            {
                return Color.Empty;
            }
        }

        public static string ToAbgrString(this Color color, string prefix = "&H")
        {
            // The order is alpha, blue, green, red, so Color.FromArgb(128, 255, 0, 0) gives
            // "&H800000FF".
            return string.Format("{4}{0:X2}{3:X2}{2:X2}{1:X2}", color.A, color.R, color.G, color.B, prefix);
        }

        public static Color FromAbgrString(this string strColor, string prefix = "&H")
        {
            if (string.IsNullOrWhiteSpace(strColor))
            {
                return Color.Empty;
            }
            try
            {
                Color color = ColorTranslator.FromHtml("#" + strColor.Trim().TrimStart(prefix.ToCharArray()).Trim());
                // The digits were parsed in ARGB order, so red and blue are swapped back:
                // "&H800000FF" parses with B = FF and returns red FF, blue 00.
                return Color.FromArgb(color.A, color.B, color.G, color.R);
            }
            catch
            {
                return Color.Empty;
            }
        }
        public static Image CreateImage(this Color background, int width = 16, int height = 16)
        {
            // Gives a 16 by 16 fill by default, with no border.
            return (background).CreateImage(new Size(width, height), default(Color), 0);
        }

        public static Image CreateImage(this Color background, Size size, Color border = default(Color), int thickness = 0)
        {
            // The caller owns the returned bitmap and must dispose it.
            Bitmap bitmap = new Bitmap(size.Width, size.Height);

            using (Graphics gfx = Graphics.FromImage(bitmap))
            {
                gfx.Clear(background);
                // A border is drawn only when its color is set, not fully transparent, and the
                // thickness is positive.
                if (!border.IsEmpty && border.A > 0 && thickness > 0)
                {
                    gfx.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                    gfx.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.Half;

                    using (Pen borderPen = new Pen(border, thickness))
                    {
                        // The rectangle spans the whole bitmap, so the pen stroke is centred on
                        // the image's outer edges.
                        gfx.DrawRectangle(borderPen, new Rectangle(Point.Empty, bitmap.Size));
                    }
                }
            }
            return bitmap;
        }

        public static void ReleaseComObject(this object comObj)
        {
            // Covariance lets any sequence of reference types match, and only its COM elements are
            // released, not the sequence itself.
            if (comObj is IEnumerable<object>)
            {
                (comObj as IEnumerable<object>).Where(obj => obj != null && Marshal.IsComObject(obj)).ForEach(
                    delegate (object obj)
                    {
                        Marshal.ReleaseComObject(obj);
                    });
            }
            else if (comObj != null && Marshal.IsComObject(comObj))
            {
                // Releasing decrements the runtime callable wrapper's reference count once.
                Marshal.ReleaseComObject(comObj);
            }
        }
    }
}
