/*
 * Named value store behind element settings: subclasses declare fields with AddField and react to
 * changes in OnFieldValueChanged. SetFieldValue writes only fields that already exist and then
 * notifies; AddField creates or replaces a field without notifying.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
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

        protected void SetFieldValue(string fieldName, object fieldValue)
        {
            if (fields.ContainsKey(fieldName))
            {
                fields[fieldName] = fieldValue;
                OnFieldValueChanged(fieldName);
            }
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
        /// Returns false and leaves val as passed when the field is missing or the cast throws,
        /// such as an int field read as Color or a null value read as a value type; callers rely on
        /// this to keep their defaults.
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
            catch
            {
            }
            return false;
        }

        protected virtual void OnFieldValueChanged(string fieldName)
        {
        }
    }
}
