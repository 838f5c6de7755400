/*
 * Extension methods over Newtonsoft.Json that turn objects into JSON text and back, swallowing any
 * failure. JsonToString chooses between a settings-based JsonConvert call and the lower-level
 * Serialize, returning null on error. JsonFromString reads with type names enabled, so each
 * embedded $type is passed to a private binder that maps one listed name directly and otherwise
 * admits only resolved types from "Zenvitor." assemblies, Lists of them and FileInfo; anything
 * else, or any other failure, yields default(T). StringToJsonFilter is a separate Regex cleanup of
 * punctuation.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class JsonExtension
    {
        /// <summary>
        /// QuoteName false wins over useJsonSettings, and both Serialize paths ignore format,
        /// defaultValueHandling and TypeNameHandling, writing unindented text with type names for
        /// all objects.
        /// </summary>
        public static string JsonToString(this object data, bool useJsonSettings = true, bool QuoteName = true, Formatting format = Formatting.None, DefaultValueHandling defaultValueHandling = DefaultValueHandling.Ignore, TypeNameHandling TypeNameHandling = TypeNameHandling.All)
        {
            try
            {
                if (!QuoteName)
                {
                    return Serialize(data, null, quoteName: false);
                }
                if (useJsonSettings)
                {
                    // This path tags each object with $id, writes repeats as $ref and drops null
                    // members.
                    JsonSerializerSettings jsonSettings = new JsonSerializerSettings
                    {
                        NullValueHandling = NullValueHandling.Ignore,
                        ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                        DefaultValueHandling = defaultValueHandling,
                        TypeNameHandling = TypeNameHandling,
                        PreserveReferencesHandling = PreserveReferencesHandling.All,
                        TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple
                    };
                    // Every "###" in the output, including any inside string values, becomes a
                    // comma.
                    return JsonConvert.SerializeObject(data, format, jsonSettings).Replace("###", ",");
                }
                return Serialize(data, null, quoteName: true);
            }
            catch (Exception)
            {
            }
            // Reached on any exception from either path, so null here means serialization failed.
            return null;
        }

        /// <summary>
        /// Emits $type for all objects with short assembly names and omits null members; with the
        /// default quoteName false, property names come out bare, e.g. {Name:"a"} rather than
        /// {"Name":"a"}.
        /// </summary>
        public static string Serialize(this object o, IContractResolver resolver = null, bool quoteName = false, Formatting format = Formatting.None)
        {
            StringWriter stringWriter = new StringWriter();
            JsonTextWriter jsonTextWriter = new JsonTextWriter(stringWriter);
            jsonTextWriter.QuoteName = quoteName;
            jsonTextWriter.Formatting = format;
            jsonTextWriter.StringEscapeHandling = StringEscapeHandling.Default;
            JsonSerializer serializer = new JsonSerializer
            {
                ContractResolver = resolver,
                NullValueHandling = NullValueHandling.Ignore,
                Formatting = format,
                TypeNameHandling = TypeNameHandling.All,
                TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple
            };
            serializer.Serialize(jsonTextWriter, o);
            return stringWriter.ToString();
        }

        /// <summary>
        /// Empty, whitespace-only or unreadable input, or a type the binder refuses, all give
        /// default(T), which is null for a class T despite the new() constraint.
        /// </summary>
        public static T JsonFromString<T>(this string str, List<Type> types = null, DefaultValueHandling defaultValueHandling = DefaultValueHandling.Ignore) where T : new()
        {
            if (!string.IsNullOrWhiteSpace(str))
            {
                try
                {
                    JsonSerializerSettings jsonSettings = new JsonSerializerSettings
                    {
                        NullValueHandling = NullValueHandling.Ignore,
                        DefaultValueHandling = defaultValueHandling,
                        TypeNameHandling = TypeNameHandling.All,
                        TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple,
                        SerializationBinder = CustomSerializationBinder.Instance
                    };
                    T result = default(T);
                    // Every $type in the text goes through CustomSerializationBinder, which is
                    // what limits the types this read can create.
                    result = JsonConvert.DeserializeObject<T>(str, jsonSettings);
                    return result;
                }
                catch (Exception)
                {
                }
            }
            return default(T);
        }

        public static string StringToJsonFilter(this string str)
        {
            // Strips each character in the class, spaces plus ASCII and full-width punctuation;
            // letters and digits stay, so "a-b, c!" becomes "abc". A null input makes
            // Regex.Replace throw.
            return Regex.Replace(str, @"[ \[ \] \^ \-_*×――(^)（^）$%~!@#$…&%￥—+=<>《》!！??？:：•`·、。，；,.;\""‘’“”-]", "");
        }

        private sealed class CustomSerializationBinder : DefaultSerializationBinder
        {
            public static readonly ISerializationBinder Instance = new CustomSerializationBinder();
            /// <summary>
            /// Lookups ignore case and use the type name as it appears in $type, without its
            /// assembly part.
            /// </summary>
            private static readonly Dictionary<string, Type> TypeDictionary = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase) {

                { "Zenvitor.Media.Common.ClipTime", typeof(Zenvitor.Media.Editing.ClipTime)}
            };
            public override Type BindToType(string assemblyName, string typeName)
            {
                Type targetType;
                // A mapped name is answered from the table before base.BindToType runs, so it is
                // never loaded from its named assembly and skips the allow-list below.
                if (TypeDictionary.TryGetValue(typeName, out targetType))
                {
                    return targetType;
                }
                // If the type cannot be resolved, base.BindToType throws, and JsonFromString's
                // catch turns that into default(T).
                targetType = base.BindToType(assemblyName, typeName);
                // Only the program's own types, lists of them and the FileInfo of a clip (what its
                // copies and style files name) are read; any other type stops the read.
                if (IsOwnType(targetType) || targetType == typeof(FileInfo) || (targetType.IsGenericType && targetType.GetGenericTypeDefinition() == typeof(List<>) && IsOwnType(targetType.GetGenericArguments()[0])))
                {
                    return targetType;
                }
                // The thrown exception aborts the whole read and is caught in JsonFromString.
                throw new JsonSerializationException("Type not allowed: " + typeName);
            }

            private static bool IsOwnType(Type type)
            {
                // Matches on the prefix of the assembly's simple name, so any assembly whose name
                // starts with "Zenvitor." passes.
                return type.Assembly.GetName().Name.StartsWith("Zenvitor.");
            }
        }
    }

}
