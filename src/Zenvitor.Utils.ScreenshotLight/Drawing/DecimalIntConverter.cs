/*
 * Lazily created singleton converter between int and decimal. Decimal goes through
 * Convert.ToInt16, which rounds half to even (2.5m gives 2) and throws OverflowException outside
 * -32768..32767.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
    internal class DecimalIntConverter : AbstractBindingConverter<int, decimal> {
        private static DecimalIntConverter uniqueInstance = null;

        private DecimalIntConverter() { }

        protected override decimal Convert(int o) {
            return System.Convert.ToDecimal(o);
        }

        protected override int Convert(decimal o) {
            return System.Convert.ToInt16(o);
        }

        public static DecimalIntConverter GetInstance() {
            if (uniqueInstance == null) {
                uniqueInstance = new DecimalIntConverter();
            }
            return uniqueInstance;
        }
    }
}
