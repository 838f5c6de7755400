/*
 * Builds a one-way XAML multi-binding for localized text. Its values reach
 * LangTextLocalizationMultiConverter in a fixed order: the current language, the key, then any
 * extra bindings.
 */
using System;
using System.Collections.Generic;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.Converters;

namespace Zenvitor.ScreenRecorderPro3.Localization
{
    internal class LangTextExtension : MultiBinding
    {
        public LangTextExtension(string key)
            : this(key, new Binding[0])
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0)
            : this(key, new[] { keyOrBinding0 })
        {
        }

        public LangTextExtension(string key, Binding keyOrBinding0, Binding binding1)
            : this(key, new[] { keyOrBinding0, binding1 })
        {
        }

        public LangTextExtension(string key, IEnumerable<Binding> bindings)
        {
            this.Mode = BindingMode.OneWay;
            this.Converter = ConverterInstance;
            // Binding to CurLangInfo on the shared Localization instance lets the target
            // re-evaluate when that property reports a change.
            this.Bindings.Add(new Binding("CurLangInfo")
            {
                Source = Localization.Instance,
                Mode = BindingMode.OneWay
            });
            // An empty key adds no binding, so the extra bindings move up one position in the
            // converter's values.
            if (!string.IsNullOrEmpty(key))
            {
                this.Bindings.Add(new Binding()
                {
                    Source = key,
                    Mode = BindingMode.OneWay
                });
            }
            foreach (var binding in bindings)
            {
                this.Bindings.Add(binding);
            }
        }

        private static LangTextLocalizationMultiConverter ConverterInstance { get; } =
            new LangTextLocalizationMultiConverter();
    }
}
