using System;
using System.Collections.Generic;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    /// <summary>
    /// Base for editable elements whose state is a name-to-value map; only names added through
    /// AddField can later be set.
    /// </summary>
    public abstract class FieldsAggregater
    {
        private Dictionary<string, object> fields = new Dictionary<string, object>();

        public bool HasField(string fieldName)
        {
            return fields.ContainsKey(fieldName);
        }

        public object GetFieldValue(string fieldName)
        {
            if (!fields.ContainsKey(fieldName))
            {
                return null;
            }

            return fields[fieldName];
        }

        /// <summary>
        /// Silently ignores names never added with AddField, so no change event fires for them.
        /// </summary>
        protected void SetFieldValue(string fieldName, object fieldValue)
        {
            if (!fields.ContainsKey(fieldName))
            {
                return;
            }

            fields[fieldName] = fieldValue;

            OnFieldValueChanged(fieldName);
        }

        protected void AddField(string fieldName, object fieldValue)
        {
            if (fields.ContainsKey(fieldName))
            {
                fields[fieldName] = fieldValue;
            }
            else
            {
                fields.Add(fieldName, fieldValue);
            }
        }

        /// <summary>
        /// Returns false and leaves val untouched when the name is missing or the stored value
        /// cannot be cast to T.
        /// </summary>
        protected bool GetFieldValueAs<T>(string fieldName, ref T val)
        {
            try
            {
                if (fields.ContainsKey(fieldName))
                {
                    val = (T)fields[fieldName];

                    return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }

        protected virtual void OnFieldValueChanged(string fieldName)
        {
        }
    }
}
