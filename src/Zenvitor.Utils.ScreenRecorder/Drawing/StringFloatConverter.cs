/*
 * Converts between a float field value and its text for binding.
 */
using System;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    internal class StringFloatConverter : AbstractBindingConverter<float, string>
    {
        private static StringFloatConverter uniqueInstance;
        public static StringFloatConverter GetInstance()
        {
            if (uniqueInstance == null)
            {
                uniqueInstance = new StringFloatConverter();
            }
            return uniqueInstance;
        }
        private StringFloatConverter() { }
        /// <summary>
        /// Unparsable text yields 0, since TryParse sets its out value to 0 on failure. Parsing
        /// follows the current culture.
        /// </summary>
        protected override float Convert(string o)
        {
            float result = 0;
            float.TryParse(o, out result);
            return result;
        }
        /// <summary>
        /// The cast truncates toward zero: 12.7 gives "12" and -3.9 gives "-3".
        /// </summary>
        protected override string Convert(float o)
        {
            return ((int)o).ToString();
        }
    }
}
