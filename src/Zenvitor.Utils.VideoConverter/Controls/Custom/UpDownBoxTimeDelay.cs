/*
 * An up-down box for a signed delay in milliseconds, laid out horizontally, with a range of
 * -10,000 to 10,000 and steps of 100 ms. It shows the delay as seconds with one decimal, and typed
 * seconds are parsed back to milliseconds and snapped to a multiple of 100.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    [CLSCompliant(false)]
    public class UpDownBoxTimeDelay : UpDownBox<long>
    {
        public UpDownBoxTimeDelay()
        {
            Orientation = Orientation.Horizontal;
            SetValueOnTextChanged = true;
            Increment = 100;
            Value = 0;
            MinValue = -10000;
            MaxValue = 10000;
        }

        protected override string Format(long value)
        {
            var ts = TimeSpan.FromMilliseconds(value);
            // 1500 ms shows as "1.5".
            return string.Format(CultureInfo.InvariantCulture, "{0:F1}", ts.TotalSeconds);
        }

        protected override long Parse(string text)
        {
            if (string.IsNullOrEmpty(text))
                return base.Parse(text);
            var ret = 0L;
            try
            {
                double r;
                if (double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out r))
                    ret = Convert.ToInt64(r * 1000);
            }
            catch
            {
            }
            return ret;
        }

        protected override long Truncate(long value)
        {
            // Integer division cuts toward zero: 1250 becomes 1200 and -1250 becomes -1200.
            return base.Truncate(value) / 100 * 100;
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
