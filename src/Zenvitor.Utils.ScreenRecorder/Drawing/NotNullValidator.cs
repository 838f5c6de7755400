/*
 * Shared validator instance that accepts any non-null value.
 */
using System;
namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class NotNullValidator : IBindingValidator
    {
        private static NotNullValidator uniqueInstance;
        private NotNullValidator() { }
        public bool Validate(Object o)
        {
            return o != null;
        }
        public static NotNullValidator GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new NotNullValidator();
            }
            return uniqueInstance;
        }
    }
}
