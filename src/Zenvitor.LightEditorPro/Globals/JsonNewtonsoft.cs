/*
 * Small Json.NET helpers: an extension that serializes any object, a reader that loads a file into
 * a typed value, and a writer that saves a string under a fixed file name.
 */
using Newtonsoft.Json;
using System.IO;

namespace Zenvitor.LightEditorPro.Globals
{
    static class JsonNewtonsoft
    {
        public static string ToJson(this object o)
        {
            if (o==null)
            {
                return null;
            }
            return JsonConvert.SerializeObject(o);
        }

        public static T FromJson<T>(string path)
        {
            try
            {
                //读入指定的Json文件
                object jsonobj = JsonConvert.DeserializeObject<object>(File.ReadAllText(path));
                // The text is parsed into a generic object and then reparsed from that object's
                // text. Any failure, including a missing file or one holding null, returns
                // default(T).
                return JsonConvert.DeserializeObject<T>(jsonobj.ToString());
            }
            catch
            {
                return default(T);
            }
        }

        public static string SaveJson(string json,string path)
        {
            string TextFontPath = path + "TextFont.json";

            // The string is serialized again, so the file holds a quoted JSON string. The path
            // needs a trailing separator.
            File.WriteAllText(TextFontPath, JsonConvert.SerializeObject(json));
            return TextFontPath;
        }
    }
}
