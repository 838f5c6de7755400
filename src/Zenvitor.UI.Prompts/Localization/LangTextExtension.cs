/*
 * Builds a one-way MultiBinding for localized text. Its first source is L10N's CurLangInfo, so the
 * target updates when SetLangTable replaces the table. The key follows as a constant binding, then
 * any extra bindings, and all values go to one shared LangTextLocalizationMultiConverter.
 */
using System.Windows.Data;
using Zenvitor.UI.Prompts.Converters;
using System.Collections.Generic;

namespace Zenvitor.UI.Prompts.Localization
{
    class LangTextExtension : MultiBinding
    {
        static LangTextLocalizationMultiConverter ConverterInstance { get; } = new LangTextLocalizationMultiConverter();

        /// <summary>
        /// These overloads let markup pass zero, one or two bindings positionally; each wraps them
        /// in an array for the main constructor.
        /// </summary>
        public LangTextExtension(string key)
            : this(key, new Binding[] { })
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0)
            : this(key, new Binding[] { keyOrBinding0 })
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0, Binding binding1)
            : this(key, new Binding[] { keyOrBinding0, binding1 })
        {
        }

        public LangTextExtension(string key, IEnumerable<Binding> bindings)
        {
            this.Mode = BindingMode.OneWay;
            this.Converter = ConverterInstance;
            this.Bindings.Add(new Binding("CurLangInfo") { Source = L10N.Instance, Mode = BindingMode.OneWay });
            // An empty key adds no binding, so extra bindings shift to index 1 of the converter's
            // values. With key "X" and one binding, the order is table, "X", then the binding's
            // value.
            if (!string.IsNullOrEmpty(key))
            {
                this.Bindings.Add(new Binding { Source = key, Mode = BindingMode.OneWay });
            }
            foreach (var one in bindings)
            {
                this.Bindings.Add(one);
            }
        }
    }
}
