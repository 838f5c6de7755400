/*
 * Keeps one in-memory table of the last value used for each editor field, so new fields start from
 * what the user picked last time. CreateField looks up or seeds that table under a key of the
 * field type name, optionally prefixed by the requesting type's name. It then returns a Field
 * carrying the value. UpdateLastFieldValue writes a field's current value back under the same key
 * form. The two methods share the key scheme through the field's Scope.
 */
using System;
using System.Collections.Generic;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    class EditorConfig
    {
        private Dictionary<string, object> lastUsedFieldValues = new Dictionary<string, object>();
        public Field CreateField(Type requestorType, FieldType fieldType, object preferredDefaultValue, bool ingoreRequestorType)
        {
            string requestorTypeName = requestorType.Name;
            // Shared fields use the bare field type name as the key; scoped ones use
            // "RequestorType.FieldType", so each requesting type remembers its own value.
            string key = ingoreRequestorType ? fieldType.Name : requestorTypeName + "." + fieldType.Name;

            object result = preferredDefaultValue;
            // A stored non-null value wins over the preferred default. A missing key or a stored
            // null is filled with the default, so the table always holds the key afterwards.
            if (this.lastUsedFieldValues.ContainsKey(key))
            {
                if (this.lastUsedFieldValues[key] != null)
                {
                    result = this.lastUsedFieldValues[key];
                }
                else
                {
                    this.lastUsedFieldValues[key] = result;
                }
            }
            else
            {
                this.lastUsedFieldValues.Add(key, result);
            }

            Field field = new Field(fieldType, "");
            // Scope is set only for scoped fields; UpdateLastFieldValue rebuilds the key from it,
            // so it must equal the requestor type name used in the key above.
            if (!ingoreRequestorType)
            {
                field.Scope = requestorType.Name;
            }
            field.Value = result;

            return field;
        }

        public void UpdateLastFieldValue(Field field)
        {
            string key = field.FieldType.Name;
            // With an empty Scope the key is the bare type name, matching the key CreateField
            // builds when ingoreRequestorType is true.
            if (!string.IsNullOrEmpty(field.Scope))
            {
                key = field.Scope + "." + key;
            }
            if (this.lastUsedFieldValues.ContainsKey(key))
            {
                this.lastUsedFieldValues[key] = field.myValue;

                return;
            }
            this.lastUsedFieldValues.Add(key, field.myValue);
        }
    }
}
