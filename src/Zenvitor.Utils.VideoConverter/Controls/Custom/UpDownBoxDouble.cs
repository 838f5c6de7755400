/*
 * An up-down box for double values that shows and reads numbers in invariant culture with a fixed
 * count of decimals, taken from DecimalPlaces held to 0 to 10. With SetValueOnTextChanged on,
 * typed text becomes the value as it changes.
 */
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.Globalization;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    [CLSCompliant(false)]
    public class UpDownBoxDouble : UpDownBox<double>
    {
        public UpDownBoxDouble()
        {
            SetValueOnTextChanged = true;
        }

        public int DecimalPlaces { get; set; }

        protected override string Format(double value)
        {
            // The inner Format builds the pattern: DecimalPlaces 2 gives "{0:F2}", so 3.14159
            // shows as "3.14".
            return string.Format(CultureInfo.InvariantCulture, string.Format("{{0:F{0}}}", DecimalPlaces.Clamp(0, 10)), value);
        }

        protected override double Parse(string text)
        {
            if (string.IsNullOrEmpty(text))
                return base.Parse(text);
            var ret = 0.0;
            try
            {
                double d;
                // Unparsable text yields 0.0 instead of the base result; only empty text goes to
                // base.Parse.
                if (double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out d))
                    ret = d;
            }
            catch
            {
            }
            return ret;
        }

        protected override double Truncate(double value)
        {
            // Rounds the base result to the decimals Format shows, using Math.Round's default
            // to-even rule: 1.25 with one place becomes 1.2.
            return Math.Round(base.Truncate(value), DecimalPlaces.Clamp(0, 10));
        }

        protected override bool KeyPressCanUse(char keyChar)
        {
            switch (keyChar)
            {
                case '\b':
                case '-':
                case '.':
                    break;

                default:

                    if (!keyChar.IsClamp('0', '9'))
                        return false;
                    break;
            }

            return true;
        }
    }
}
