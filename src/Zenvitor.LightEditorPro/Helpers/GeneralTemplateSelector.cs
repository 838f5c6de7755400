/*
 * Picks a DataTemplate from an Items list declared as the selector's XAML content, first by the
 * item's type and then by a string key.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Zenvitor.Media.Editing.Extension;

namespace Zenvitor.LightEditorPro.Helpers
{
    [ContentProperty(nameof(Items))]
    class GeneralTemplateSelector : DataTemplateSelector
    {
        public GeneralTemplateSelector()
        {
            this.Items = new ObservableCollection<DataTemplate>();
        }

        public ObservableCollection<DataTemplate> Items { get; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Keeps templates whose DataType is a Type that the item is an instance of; a null
            // item matches none.
            var matchingTemplates = this.Items
                .Where(template => template.DataType is Type && 
                                   (template.DataType as Type).IsInstanceOfType(item))
                .ToArray();

            // When several templates match, the one ranked first by TypeDepthComparer in
            // descending order is used.
            var dataTemplate = matchingTemplates
                    .OrderByDescending(template => (Type)template.DataType, new TypeDepthComparer())
                    .FirstOrDefault();

            if (dataTemplate == null)
            {
                var stringType = this.Items
                .Where(template => template.DataType is string)
                .ToArray();

                // Fallback for templates keyed by a string DataType; the "IsNumeric" key applies
                // when the item passes the IsNumeric extension check.
                dataTemplate = stringType.Select(template =>
                {
                    switch (Convert.ToString(template.DataType))
                    {
                        case "IsNumeric" when item.IsNumeric():
                            return template;
                        default: break;
                    }
                    return null;
                }).FirstOrDefault();
            }

            // With no match, the base selector's result is returned.
            return dataTemplate ?? base.SelectTemplate(item, container);
        }
    }
}
