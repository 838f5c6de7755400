/*
 * Serializes any object to a JSON string through Newtonsoft.Json, using one shared, replaceable
 * settings object that by default leaves null-valued members out of the output.
 */
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Helper
{
    public static class JsonExtensions
    {
        /// <summary>
        /// Callers can set this, and the change applies to every later ToJson call in the process.
        /// </summary>
        public static JsonSerializerSettings DefaultJsonSerializerSettings { get; set; }

        static JsonExtensions() {
            DefaultJsonSerializerSettings = new JsonSerializerSettings()
            {
                NullValueHandling = NullValueHandling.Ignore,
            };
        }

        /// <summary>
        /// Use JsonConvert.SerializeObject(value, DefaultJsonSerializerSettings) to convert an object to JSON
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static string ToJson(this object obj) {
            return JsonConvert.SerializeObject(obj, DefaultJsonSerializerSettings);
        }
    }
}
