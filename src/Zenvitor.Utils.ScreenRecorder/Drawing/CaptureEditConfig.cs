/*
 * Remembers the last value used for each drawing field so new fields start with it. Keys are
 * "TypeName.FieldName", or the bare field name when the requester type is ignored. CreateField
 * reads and seeds the map, and UpdateLastFieldValue writes back to the same key.
 */
using System;
using System.Collections.Generic;


namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class CaptureEditConfig
    {
        private Dictionary<string, object> lastUsedFieldValues = new Dictionary<string, object>();

        /// <summary>
        /// A stored non-null value wins over preferredDefaultValue. A missing or null entry is
        /// replaced by the default. Type.Name carries no namespace, so two types with the same
        /// short name share entries.
        /// </summary>
        public Field CreateField(Type requestorType, FieldType fieldType, object preferredDefaultValue, bool ingoreRequestorType)
        {
            string requestorName = requestorType.Name;
            string fieldName = ingoreRequestorType ? fieldType.Name : requestorName + "." + fieldType.Name;

            object lastUsedFieldValue = preferredDefaultValue;
            if (lastUsedFieldValues.ContainsKey(fieldName))
            {
                if (lastUsedFieldValues[fieldName] != null)
                {
                    lastUsedFieldValue = lastUsedFieldValues[fieldName];
                }
                else
                {
                    lastUsedFieldValues[fieldName] = lastUsedFieldValue;
                }
            }
            else
            {
                lastUsedFieldValues.Add(fieldName, lastUsedFieldValue);
            }

            Field createdField = new Field(fieldType, "");

            if (!ingoreRequestorType)
            {
                createdField.Scope = requestorType.Name;
            }
            createdField.Value = lastUsedFieldValue;

            return createdField;
        }

        /// <summary>
        /// The key is rebuilt from Scope, so a field created with the requester type ignored maps
        /// back to its bare name only while its Scope is empty. A null value can be stored; the
        /// next CreateField then falls back to its default.
        /// </summary>
        public void UpdateLastFieldValue(Field field)
        {
            string fieldName = field.FieldType.Name;
            if (!String.IsNullOrEmpty(field.Scope))
            {
                fieldName = field.Scope + "." + fieldName;
            }
            if (lastUsedFieldValues.ContainsKey(fieldName))
            {
                lastUsedFieldValues[fieldName] = field.myValue;
            }
            else
            {
                lastUsedFieldValues.Add(fieldName, field.myValue);
            }
        }
    }
}
