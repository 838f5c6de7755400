/*
 * Holds the active string table for the prompts UI in one shared instance and looks texts up by
 * key. SetLangTable swaps the table and raises a change for CurLangInfo, which LangTextExtension
 * binds to, so bound texts are recomputed. Code-behind that calls Get reads a text only once and
 * does not refresh.
 */
using System.Windows;
using System.Windows.Markup;
using System.Collections;
using Zenvitor.UI.Prompts;
using System.Runtime.CompilerServices;

namespace Zenvitor.UI.Prompts.Localization
{
    public class L10N:NotifyPropertyChangedObject
    {
        // 语言哈希表
        internal Hashtable langHashTable = null;

        public static string CurLanguage { get; set; } = "English";
        internal static L10N Instance { get; } = new L10N();

        /// <summary>
        /// Set the table before creating windows whose constructors call Get, such as
        /// TrialReminderWindow.
        /// </summary>
        public static void SetLangTable(Hashtable hashtable)
        {
            Instance.langHashTable = hashtable;
            Instance.RaisePropertyChanged(nameof(CurLangInfo));
        }

        /// <summary>
        /// The current table; LangTextExtension binds to it so texts refresh when it changes.
        /// </summary>
        public Hashtable CurLangInfo => langHashTable;

        internal static string Get(string key)
        {
            return Instance.GetLang(key);
        }

        internal string GetLang(string key)
        {
            // A null or empty key gives an empty string. A missing key, a null table, or a stored
            // null value (its ToString throws and is caught) gives the key wrapped in '#'; for
            // example, a missing "TrialLogin" becomes "#TrialLogin#".
            if (!string.IsNullOrEmpty(key))
            {
                try
                {
                    if (langHashTable != null && langHashTable.ContainsKey(key))
                    {
                        return langHashTable[key].ToString();
                    }
                }
                catch { }

                return "#" + key + "#";
            }

            return "";
        }


    }
}
