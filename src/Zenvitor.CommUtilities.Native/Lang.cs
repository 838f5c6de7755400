using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Xml;
using V2 = Zenvitor.CommUtilities.Base.V2.Helpers;

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// One language table: a file &lt;LanguageName&gt;.xml whose root element carries the display
    /// name in its LangName attribute and holds one child per text, keyed by its name attribute.
    /// </summary>
    public class LangInfo
    {
        public string File { get; set; }

        public string LanguageName { get; set; }

        public string DisplayName { get; set; }

        internal Dictionary<string, string> Attributes { get; } = new Dictionary<string, string>();

        internal Dictionary<string, string> Items { get; } = new Dictionary<string, string>();
    }

    /// <summary>
    /// The language tables of the program and the texts of the current language.
    /// </summary>
    public static class Lang
    {
        private static LangInfo current;

        private static string currentLanguageName = string.Empty;

        public static LangInfo[] LangInfos { get; private set; }

        /// <summary>
        /// Loads the tables of langDir (by default the Lang folder beside the program) and those
        /// embedded in the calling assembly under resNamespace into the tables already loaded (a
        /// host's and each hosted part's); texts loaded before come first, then a file's, then a
        /// resource's. With supportLangs, only the languages named there are added.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Init(string langDir, string[] supportLangs, string resNamespace)
        {
            LangInfo[] loaded = LangInfos ?? new LangInfo[0];
            var infos = loaded.ToDictionary(i => i.LanguageName);
            if (string.IsNullOrEmpty(langDir))
            {
                langDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang");
            }
            if (Directory.Exists(langDir))
            {
                foreach (string file in Directory.GetFiles(langDir, "*.xml"))
                {
                    using (Stream stream = System.IO.File.OpenRead(file))
                    {
                        Load(infos, Path.GetFileNameWithoutExtension(file), file, stream);
                    }
                }
            }
            if (!string.IsNullOrEmpty(resNamespace))
            {
                Assembly assembly = Assembly.GetCallingAssembly();
                string prefix = resNamespace + ".";
                foreach (string name in assembly.GetManifestResourceNames().Where(n => n.StartsWith(prefix) && n.EndsWith(".xml")))
                {
                    using (Stream stream = assembly.GetManifestResourceStream(name))
                    {
                        Load(infos, name.Substring(prefix.Length, name.Length - prefix.Length - 4), name, stream);
                    }
                }
            }
            LangInfos = infos.Values.Where(i => supportLangs == null || supportLangs.Contains(i.LanguageName) || loaded.Contains(i))
                .OrderBy(i => i.LanguageName, StringComparer.OrdinalIgnoreCase).ToArray();
            current = null;
            UpdateCurrent();
        }

        private static void Load(Dictionary<string, LangInfo> infos, string languageName, string file, Stream stream)
        {
            var doc = new XmlDocument { XmlResolver = null };
            doc.Load(stream);
            XmlElement root = doc.DocumentElement;
            if (root == null || root.Attributes["LangName"] == null)
            {
                return;
            }
            if (!infos.TryGetValue(languageName, out LangInfo info))
            {
                info = new LangInfo { File = file, LanguageName = languageName, DisplayName = root.Attributes["LangName"].Value };
                infos.Add(languageName, info);
            }
            foreach (XmlAttribute attribute in root.Attributes)
            {
                if (!info.Attributes.ContainsKey(attribute.Name))
                {
                    info.Attributes.Add(attribute.Name, attribute.Value);
                }
            }
            foreach (XmlNode node in root.ChildNodes)
            {
                XmlAttribute name = node.Attributes?["name"];
                if (name != null && !info.Items.ContainsKey(name.Value))
                {
                    info.Items.Add(name.Value, node.InnerText);
                }
            }
        }

        /// <summary>
        /// Switches the current table. An unknown name keeps the table in use (English after
        /// Init).
        /// </summary>
        public static string CurrentLanguageName
        {
            get { return currentLanguageName; }
            set
            {
                currentLanguageName = value ?? string.Empty;
                UpdateCurrent();
            }
        }

        private static LangInfo English
        {
            get { return Find("English"); }
        }

        private static LangInfo Find(string languageName)
        {
            return LangInfos?.FirstOrDefault(i => i.LanguageName == languageName);
        }

        private static void UpdateCurrent()
        {
            current = Find(currentLanguageName) ?? current ?? English;
        }

        /// <summary>
        /// The text of key in the current language (a root attribute with isAttrib). A missing or
        /// empty text is taken from English when returnEnglishIfNotExist is set; a key found
        /// nowhere gives "#key#".
        /// </summary>
        public static string Get(string key, bool isAttrib = false, bool returnEnglishIfNotExist = false)
        {
            string value = GetValue(current, key, isAttrib);
            if (string.IsNullOrEmpty(value) && returnEnglishIfNotExist)
            {
                value = GetValue(English, key, isAttrib) ?? value;
            }
            return value ?? "#" + key + "#";
        }

        private static string GetValue(LangInfo info, string key, bool isAttrib)
        {
            string value = null;
            if (info != null && key != null)
            {
                (isAttrib ? info.Attributes : info.Items).TryGetValue(key, out value);
            }
            return value;
        }

        /// <summary>
        /// All texts of a language (English for an unknown one), for tables kept by other parts.
        /// </summary>
        public static Hashtable GetCommLangTable(string langName)
        {
            LangInfo info = Find(langName) ?? English;
            return info == null ? new Hashtable() : new Hashtable(info.Items);
        }

        /// <summary>
        /// The two-letter code of a language name, e.g. "de" for "German".
        /// </summary>
        public static string GetLangCode(string langName)
        {
            return V2.LangHelper.GetLangCode(langName);
        }
    }
}
