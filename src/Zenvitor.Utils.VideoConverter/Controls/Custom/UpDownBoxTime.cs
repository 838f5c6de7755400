/*
 * An up-down box whose long value counts milliseconds and is shown as
 * hours:minutes:seconds.milliseconds. Parse splits text on ':' and '.', so Format's output reads
 * back to the same value, and shorter entries are read as seconds, minutes:seconds or
 * hours:minutes:seconds. The constructor sets a 100 ms step and a range of 0 to 1000 ms.
 */
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.Globalization;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    [CLSCompliant(false)]
    public class UpDownBoxTime : UpDownBox<long>
    {
        public UpDownBoxTime()
        {
            Increment = 100;
            Value = 0;
            MinValue = 0;
            MaxValue = 1000;
        }

        protected override string Format(long value)
        {
            var ts = TimeSpan.FromMilliseconds(value);
            // Casting TotalHours keeps hours past 24 instead of wrapping them: 3,723,456 ms gives
            // "01:02:03.456".
            return string.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", (int)ts.TotalHours, ts.Minutes, ts.Seconds, ts.Milliseconds);
        }

        protected override long Parse(string text)
        {
            if (string.IsNullOrEmpty(text))
                return base.Parse(text);
            var ret = 0L;
            try
            {
                // Empty pieces are dropped, so "1::30" counts as two parts, and a '.' splits just
                // like ':'.
                var split = text.Split(":.".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                switch (split.Length)
                {
                    // A single part is taken as seconds: "90" gives 90,000, and a failed parse
                    // leaves 0.
                    case 1:
                        {
                            long h;
                            // Each part passes through Eval() and must come back as a string;
                            // anything else reaches TryParse as null and the part counts as 0.
                            if (long.TryParse(split[0].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out h))
                                ret = h * 1000;
                        }
                        break;

                    // Read as minutes:seconds, so "1:30" gives 90,000; "5.5" also lands here, as 5
                    // minutes and 5 seconds.
                    case 2:
                        {
                            long m;
                            if (!long.TryParse(split[0].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out m))
                                m = 0;
                            long s;
                            if (!long.TryParse(split[1].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out s))
                                s = 0;
                            ret = (m * 60 + s) * 1000;
                        }
                        break;

                    // Read as hours:minutes:seconds: "1:02:03" gives 3,723,000.
                    case 3:
                        {
                            long h;
                            if (!long.TryParse(split[0].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out h))
                                h = 0;
                            long m;
                            if (!long.TryParse(split[1].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out m))
                                m = 0;
                            long s;
                            if (!long.TryParse(split[2].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out s))
                                s = 0;
                            ret = (h * 3600 + m * 60 + s) * 1000;
                        }
                        break;

                    // Text made only of separators gives 0.
                    case 0:
                        break;

                    // Four or more parts are read as hours, minutes, seconds and milliseconds, and
                    // any extra parts are ignored. "01:02:03.456" gives 3,723,456, and the last
                    // part counts whole milliseconds, so ".5" adds 5 ms, not 500.
                    default:
                        {
                            long h;
                            if (!long.TryParse(split[0].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out h))
                                h = 0;
                            long m;
                            if (!long.TryParse(split[1].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out m))
                                m = 0;
                            long s;
                            if (!long.TryParse(split[2].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out s))
                                s = 0;
                            long ms;
                            if (!long.TryParse(split[3].Eval() as string, NumberStyles.Any, CultureInfo.InvariantCulture, out ms))
                                ms = 0;
                            ret = (h * 3600 + m * 60 + s) * 1000 + ms;
                        }
                        break;
                }
            }
            catch
            {
            }
            return ret;
        }

        protected override bool KeyPressCanUse(char keyChar)
        {
            switch (keyChar)
            {
                case '\b':
                case ':':
                    return true;
            }
            // Only backspace, ':' and characters within '0'..'9' pass.
            return keyChar.IsClamp('0', '9');
        }
    }
}
