/*
 * Small Json.NET helpers that serialize an object, read a typed value from a file, and write a
 * string to a fixed-name JSON file.
 */
using Newtonsoft.Json;
using System.IO;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
	internal static class JsonNewtonsoft
	{
		public static string ToJson(this object o)
		{
			if (o == null)
				return null;
			return JsonConvert.SerializeObject(o);
		}

		public static T FromJson<T>(string path)
		{
			try
			{

				// Parses the file into a generic object, turns it back into JSON text and
				// deserializes that as T; a missing file or bad JSON yields default(T).
				return JsonConvert.DeserializeObject<T>(JsonConvert.DeserializeObject<object>(File.ReadAllText(path)).ToString());
			}
			catch
			{

				return default(T);
			}

		}

		public static string SaveJson(string json, string path)
		{
			// path is used as a prefix, so it needs a trailing separator to name a file inside a
			// folder.
			string tpath = path + "TextFont.json";
			File.WriteAllText(tpath, JsonConvert.SerializeObject(json));
			return tpath;
		}
	}
}
