/*
 * Converts between JSON text and objects with Json.NET and avoids throwing: parse or serialization
 * errors give null, default(T), an empty JObject or JArray, or an empty string. A static
 * constructor builds one read and one write settings object once, and JsonTo and the first ToJson
 * share them. JsonTo parses through ToJToken first and falls back to direct deserialization. The
 * ToJson overload that takes a property list builds fresh settings on every call around the nested
 * resolver. That resolver filters properties by name and can drop values equal to their
 * DefaultValueAttribute.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Extension
{
    public static class JsonExt
    {
        #region Private Field

        /// <summary>
        /// Reading replaces existing nested objects and collections rather than merging into them.
        /// It reads dates in the fixed pattern and reads enums by name.
        /// </summary>
        private static readonly JsonSerializerSettings JsonReadSerializerSettings;

        /// <summary>
        /// Writing emits compact text, omits null members and skips reference loops instead of
        /// throwing. It writes dates in the same pattern and enums as names.
        /// </summary>
        private static readonly JsonSerializerSettings JsonWriteSerializerSettings;

        #endregion

        #region Ctors

        static JsonExt()
        {
            JsonReadSerializerSettings = new JsonSerializerSettings
            {
                ObjectCreationHandling = ObjectCreationHandling.Replace,
                Converters = new List<JsonConverter>()
                {
                    new IsoDateTimeConverter() { DateTimeFormat = "yyyy'-'MM'-'dd' 'HH':'mm':'ss" },
                    new StringEnumConverter()
                }
            };

            JsonWriteSerializerSettings = new JsonSerializerSettings
            {
                Formatting = Formatting.None,
                NullValueHandling = NullValueHandling.Ignore,
                ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                Converters = new List<JsonConverter>
                {
                    new IsoDateTimeConverter() { DateTimeFormat = "yyyy'-'MM'-'dd' 'HH':'mm':'ss" },
                    new StringEnumConverter()
                }
            };
        }

        #endregion

        #region Public Mothods

        /// <summary>
        /// 字符串转换成JToken
        /// </summary>
        public static JToken ToJToken(this string jsonString)
        {
            try
            {
                if (string.IsNullOrEmpty(jsonString))
                {
                    return null;
                }
                // The trim happens before Parse, so the catch below sees the trimmed text.
                // Whitespace-only input trims to empty, fails to parse and returns null there.
                jsonString = jsonString.Trim();
                return JToken.Parse(jsonString);
            }
            catch
            {
                if (string.IsNullOrEmpty(jsonString))
                {
                    return null;
                }
                // Text shaped like an object or array that is not valid JSON becomes an empty
                // container: "{bad}" yields an empty JObject. Any other invalid text returns null.
                if (jsonString.StartsWith("{") && jsonString.EndsWith("}"))
                {
                    return new JObject();
                }
                if (jsonString.StartsWith("[") && jsonString.EndsWith("]"))
                {
                    return new JArray();
                }
            }

            return null;
        }

        /// <summary>
        /// 字符串序列化为对象
        /// </summary>
        public static T JsonTo<T>(this string jsonString)
        {
            try
            {
                // This first attempt reads through the parsed token with the read settings; a null
                // token from empty text throws here and reaches the fallback.
                return ToJToken(jsonString).ToObject<T>(JsonSerializer.Create(JsonReadSerializerSettings));
            }
            catch
            {
                try
                {
                    // Reached when ToJToken gives null or its token cannot convert to T. Empty
                    // text returns default(T) directly, and a second failure also ends in
                    // default(T), so callers cannot tell a failure from a real default value.
                    return string.IsNullOrEmpty(jsonString) ? default(T) : JsonConvert.DeserializeObject<T>(jsonString, JsonReadSerializerSettings);
                }
                catch
                {
                    return default(T);
                }
            }
        }

        /// <summary>
        /// 对象序列化为字符串
        /// </summary>
        public static string ToJson(this object @object)
        {
            try
            {
                // Null input and any serialization error both give an empty string.
                return @object == null ? string.Empty : JsonConvert.SerializeObject(@object, JsonWriteSerializerSettings);
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// 对象序列化为字符串
        /// </summary>
        /// <param name="object">对象</param>
        /// <param name="properties">包含或排除的属性，为空忽略</param>
        /// <param name="includeOrExclude">包含属性或排除属性</param>
        /// <param name="excludeDefault">是否忽略默认值属性</param>
        public static string ToJson(this object @object, string[] properties, bool includeOrExclude = true, bool excludeDefault = false)
        {
            try
            {
                if (@object == null)
                {
                    return string.Empty;
                }

                // These settings leave out StringEnumConverter, so this overload writes enums as
                // numbers, unlike the other ToJson.
                var settings = new JsonSerializerSettings
                {
                    Formatting = Formatting.None,
                    NullValueHandling = NullValueHandling.Ignore,
                    ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                    Converters = new List<JsonConverter>
                    {
                        new IsoDateTimeConverter() { DateTimeFormat = "yyyy'-'MM'-'dd' 'HH':'mm':'ss" }
                    },
                    ContractResolver = new PropertiesOrDefaultContractResolver(properties, includeOrExclude, excludeDefault)
                };
                // A new resolver is made on each call, so contracts filtered for one property list
                // are never cached and reused for another.
                return JsonConvert.SerializeObject(@object, settings);
            }
            catch
            {
                return string.Empty;
            }
        }

        #endregion

        /// <summary>
        /// Resolver for the filtering ToJson. CreateProperties keeps or drops members by name, and
        /// CreateProperty can attach a per-object check against DefaultValueAttribute.
        /// </summary>
        private class PropertiesOrDefaultContractResolver : DefaultContractResolver
        {
            private readonly bool _includeOrExclude;

            private readonly bool _excludeDefault;

            private readonly string[] _properties;

            public PropertiesOrDefaultContractResolver(string[] properties, bool includeOrExclude, bool excludeDefault)
            {
                _properties = properties;
                _includeOrExclude = includeOrExclude;
                _excludeDefault = excludeDefault;
            }

            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                var resultProperty = base.CreateProperty(member, memberSerialization);
                if (_excludeDefault)
                {
                    // Runs for each object being written. Equals compares boxed values, so the
                    // attribute's type must match the member's. [DefaultValue(0)] on a long member
                    // compares int 0 with long 0, finds them unequal and still writes the member.
                    resultProperty.ShouldSerialize = obj =>
                    {
                        var attributes = member.GetCustomAttributes(false).OfType<DefaultValueAttribute>();
                        foreach (var defaultValueAttribute in attributes)
                        {
                            switch (member.MemberType)
                            {
                                case MemberTypes.Field:
                                    var fieldInfo = (FieldInfo)member;
                                    if (Equals(defaultValueAttribute.Value, fieldInfo.GetValue(obj)))
                                    {
                                        return false;
                                    }
                                    break;
                                case MemberTypes.Property:
                                    var propertyInfo = (PropertyInfo)member;
                                    // A write-only property cannot be read for comparison, so it
                                    // is written.
                                    if (propertyInfo.CanRead && Equals(defaultValueAttribute.Value, propertyInfo.GetValue(obj)))
                                    {
                                        return false;
                                    }
                                    break;
                            }
                        }
                        return true;
                    };
                }
                return resultProperty;
            }

            protected override IList<JsonProperty> CreateProperties(Type type, MemberSerialization memberSerialization)
            {
                var list = base.CreateProperties(type, memberSerialization);
                // A null list turns filtering off and keeps every property.
                if (_properties != null)
                {
                    // Names are matched exactly, with case, against the serialized names, which
                    // include any JsonProperty renames. An empty array in include mode leaves
                    // nothing and yields "{}"; in exclude mode it keeps everything.
                    return list.Where(p => _includeOrExclude ? _properties.Contains(p.PropertyName) : !_properties.Contains(p.PropertyName)).ToList();
                }
                return list;
            }
        }
    }
}
