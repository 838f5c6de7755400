// Stand-in for the parts of the SubtitleEdit subtitle library (libse) that
// Zenvitor.Media.Editing's AssCommon calls: timed lines and ASS style/event text.
// Written from those callers and the ASS format; libse itself is not served by any registry.
using System;
using System.Linq;

namespace Zenvitor.Media.Editing.SubtitleEdit
{
    /// <summary>
    /// A time given in milliseconds, split into clock parts; hours are not wrapped at a day.
    /// </summary>
    public class TimeCode
    {
        private readonly double totalMilliseconds;

        public TimeCode(double totalMilliseconds)
        {
            this.totalMilliseconds = totalMilliseconds;
        }

        public int Hours => (int)(totalMilliseconds / 3600000);

        public int Minutes => (int)(totalMilliseconds / 60000 % 60);

        public int Seconds => (int)(totalMilliseconds / 1000 % 60);

        public int Milliseconds => (int)(totalMilliseconds % 1000);
    }

    /// <summary>
    /// One timed subtitle event. Margins are kept as the text written to the file.
    /// </summary>
    public class Paragraph
    {
        public string Text { get; set; } = "";
        public int Layer { get; set; }
        public string Actor { get; set; }
        public string Style { get; set; }
        public string Extra { get; set; }
        public string Effect { get; set; }
        public bool IsComment { get; set; }
        public string MarginL { get; set; }
        public string MarginR { get; set; }
        public string MarginV { get; set; }
        public TimeCode StartTime { get; set; } = new TimeCode(0);
        public TimeCode EndTime { get; set; } = new TimeCode(0);
    }

    /// <summary>
    /// An ASS style: white Arial 20 with a black outline, margins 10, unless set here.
    /// </summary>
    public class SsaStyle
    {
        public string Name { get; set; } = "Default";
        public string BorderStyle { get; set; } = "1";
        public string Alignment { get; set; } = "2";

        /// <summary>
        /// The "Style:" line with one value per field of the given "Format:" line, in its order.
        /// </summary>
        public string ToRawAss(string format)
        {
            var fields = format.Substring(format.IndexOf(':') + 1).Split(',').Select(f => f.Trim().ToLowerInvariant());
            return "Style: " + string.Join(",", fields.Select(ValueOf));
        }

        private string ValueOf(string field)
        {
            switch (field)
            {
                case "name": return Name;
                case "fontname": return "Arial";
                case "fontsize": return "20";
                case "primarycolour": return "&H00FFFFFF";
                case "secondarycolour": return "&H0300FFFF";
                case "outlinecolour":
                case "tertiarycolour": return "&H00000000";
                case "backcolour": return "&H02000000";
                case "scalex":
                case "scaley": return "100";
                case "borderstyle": return BorderStyle;
                case "outline":
                case "shadow": return "2";
                case "alignment": return Alignment;
                case "marginl":
                case "marginr":
                case "marginv": return "10";
                case "encoding": return "1";
                default: return "0";
            }
        }
    }

    public static class AdvancedSubStationAlpha
    {
        private const string StyleFormat = "Format: Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, Encoding";

        /// <summary>
        /// The "Default" style line, in the standard [V4+ Styles] field order.
        /// </summary>
        public static string DefaultStyle => new SsaStyle().ToRawAss(StyleFormat);

        /// <summary>
        /// Event text with its line breaks written as ASS "\N".
        /// </summary>
        public static string FormatText(Paragraph p)
        {
            return (p.Text ?? "").Replace("\r\n", "\\N").Replace("\n", "\\N");
        }
    }
}
