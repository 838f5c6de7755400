/*
 * Extension helpers that move subtitle text and style between the server's payload types and the
 * editor's models. Subtitle lines are converted field by field in both directions. Style
 * conversion also translates alignment codes, letter spacing, vertical position and colors. Colors
 * travel as comma-separated "r,g,b,x" strings, with opacity kept apart from the opaque brush.
 * Standalone utilities alongside these cover a cancellable download, query-string building,
 * nth-occurrence string handling, timer-driven progress and picking the subtitle to preview.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing.Model;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using SegmentText = Zenvitor.Media.Editing.Model.SegmentText;
using System.Web;
using System.Reflection;
using System.Windows.Media;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public static class VideoTranslateHelper
    {
        /// <summary>
        /// Returns a new list, so adding to or removing from it leaves the source list untouched.
        /// </summary>
        public static List<Media.Editing.Model.SubtitleInfo> toSubtitleInfos(this List<VoiceSubtitleInfo> voiceSubtitleInfos)
        {
            return voiceSubtitleInfos.Cast<Media.Editing.Model.SubtitleInfo>().ToList();
        }

        /// <summary>
        /// OfType drops any element that is not a VoiceSubtitleInfo, nulls included, so the result
        /// can be shorter than the input.
        /// </summary>
        public static List<VoiceSubtitleInfo> toVoiceSubtitleInfos(this List<Media.Editing.Model.SubtitleInfo> subtitleInfos)
        {
            return subtitleInfos.OfType<VoiceSubtitleInfo>().ToList();
        }

        /// <summary>
        /// Sends the record's Title under its TaskId with the current ApiToken. For a
        /// WebServerException, its Data goes to statistics. Every exception from this call is
        /// caught, so renaming never throws to the caller.
        /// </summary>
        public static void UpdateTranslateNameToServer(this TranslateRecord translateRecord)
        {
            try
            {
                VideoTranslateServer.UpdateTranslateNameToServer(translateRecord.TaskId, translateRecord.Title, Passport.Instance.ApiToken);
            }
            catch (Exception e)
            {
                if (e is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(e.Data);
                }
            }
        }

        /// <summary>
        /// Each payload item becomes a VoiceSubtitleInfo built from start, end and text, with
        /// speaker, voice, volume, rate, language code and uuid copied over. List order is
        /// preserved.
        /// </summary>
        public static List<VoiceSubtitleInfo> ToSubtitles(this List<SubtitleDataPara> subtitleDataParas)
        {
            var subtitleInfos = new List<VoiceSubtitleInfo>();
            subtitleDataParas.ForEach(item =>
            {
                subtitleInfos.Add(new VoiceSubtitleInfo(item.start, item.end, item.text)
                {
                    Speaker = item.speaker,
                    Voice = item.voice,
                    Volume = item.volume,
                    Rate = item.rate,
                    LanguageLocalCode = item.language_local_code,
                    Uuid = item.uuid
                });
            });
            return subtitleInfos;
        }

        /// <summary>
        /// Reverse of ToSubtitles. BeginTime, EndTime and Volume are cast to int, which drops any
        /// fraction, so 1500.9 becomes 1500 and a round trip can shift times slightly.
        /// </summary>
        public static List<SubtitleDataPara> ToSubtitleDataPara(this List<VoiceSubtitleInfo> subtitleInfos)
        {
            var subtitleDataParas = new List<SubtitleDataPara>();
            subtitleInfos.ForEach(item =>
            {
                subtitleDataParas.Add(new SubtitleDataPara()
                {
                    start = (int)(item.BeginTime),
                    end = (int)(item.EndTime),
                    text = item.Text,
                    speaker = item.Speaker,
                    voice = item.Voice,
                    volume = (int)item.Volume,
                    rate = item.Rate,
                    language_local_code = item.LanguageLocalCode,
                    uuid = item.Uuid
                });
            });
            return subtitleDataParas;
        }

        /// <summary>
        /// Alignment codes 1, 2 and 3 map to Left, Center and Right, and any other code keeps Left.
        /// Each color string becomes an opaque brush plus a separate value from ToAssOpacity.
        /// letter_spacing is doubled into TextSpace, and vertical_position is copied unchanged into
        /// Bottom.
        /// </summary>
        public static SegmentText SegmentStyle(this SubtitleStylePara subtitleStylePara)
        {
            var segment = new SegmentText();
            var alignment = System.Windows.Forms.HorizontalAlignment.Left;
            switch (subtitleStylePara.alignment)
            {
                case 1:
                    alignment = System.Windows.Forms.HorizontalAlignment.Left;
                    break;
                case 2:
                    alignment = System.Windows.Forms.HorizontalAlignment.Center;
                    break;
                case 3:
                    alignment = System.Windows.Forms.HorizontalAlignment.Right;
                    break;
            }
            segment.Alignment = alignment;
            segment.Foreground = subtitleStylePara.font_color.ToAssBrushWithoutOpacity();
            segment.TextOpacity = subtitleStylePara.font_color.ToAssOpacity();
            segment.IsBold = subtitleStylePara.font_bold;
            segment.IsItalic = subtitleStylePara.font_italic;
            segment.IsUnderline = subtitleStylePara.font_underline;
            segment.FontSize = subtitleStylePara.font_size;
            segment.TextSpace = subtitleStylePara.letter_spacing * 2;
            segment.Bottom = subtitleStylePara.vertical_position;
            segment.BackgroundDataStyle.ShowBackground = subtitleStylePara.enable_bg;
            segment.BackgroundDataStyle.BackgroundColor = subtitleStylePara.backcolor.ToAssBrushWithoutOpacity();
            segment.BackgroundDataStyle.BackgroundOpacity = subtitleStylePara.backcolor.ToAssOpacity();
            segment.StrokeDataStyle.ShowStroke = subtitleStylePara.enable_stroke;
            segment.StrokeDataStyle.Stroke = subtitleStylePara.stroke_color.ToAssBrushWithoutOpacity();
            segment.StrokeDataStyle.StrokeOpacity = subtitleStylePara.stroke_color.ToAssOpacity();
            segment.StrokeDataStyle.StrokeThickness = subtitleStylePara.stroke_width;
            return segment;
        }

        /// <summary>
        /// Inverse of SegmentStyle, except that Bottom is sent as a percentage of height rounded to
        /// two places; 54 over 1080 gives 5. An alignment other than the three handled values is
        /// sent as 0. TextSpace is halved and rounded with Math.Round's default to-even rule, so 5
        /// gives 2.5, which rounds to 2. FontSize and StrokeThickness are truncated to int.
        /// </summary>
        public static SubtitleStylePara ToSubtitleStylePara(this SegmentText segmentText, double height)
        {
            var subtitleStylePara = new SubtitleStylePara();
            int align = 0;
            switch (segmentText.Alignment)
            {
                case System.Windows.Forms.HorizontalAlignment.Left:
                    align = 1;
                    break;
                case System.Windows.Forms.HorizontalAlignment.Center:
                    align = 2;
                    break;
                case System.Windows.Forms.HorizontalAlignment.Right:
                    align = 3;
                    break;
            }
            subtitleStylePara.alignment = align;
            subtitleStylePara.font_color = segmentText.Foreground.ConvertAssBrushToString(segmentText.TextOpacity);
            subtitleStylePara.font_bold = segmentText.IsBold;
            subtitleStylePara.font_italic = segmentText.IsItalic;
            subtitleStylePara.font_underline = segmentText.IsUnderline;
            subtitleStylePara.font_size = (int)segmentText.FontSize;
            subtitleStylePara.letter_spacing = (int)Math.Round(segmentText.TextSpace / 2);
            subtitleStylePara.vertical_position = Math.Round(segmentText.Bottom / height * 100,2);
            subtitleStylePara.enable_bg = segmentText.BackgroundDataStyle.ShowBackground;
            subtitleStylePara.backcolor = segmentText.BackgroundDataStyle.BackgroundColor.ConvertAssBrushToString(segmentText.BackgroundDataStyle.BackgroundOpacity);
            subtitleStylePara.enable_stroke = segmentText.StrokeDataStyle.ShowStroke;
            subtitleStylePara.stroke_color = segmentText.StrokeDataStyle.Stroke.ConvertAssBrushToString(segmentText.StrokeDataStyle.StrokeOpacity);
            subtitleStylePara.stroke_width = (int)segmentText.StrokeDataStyle.StrokeThickness;
            return subtitleStylePara;
        }

        /// <summary>
        /// Expects four comma-separated parts, read as r, g, b and an alpha byte. Any other part
        /// count gives opaque black. A part outside 0-255, or one that is not a whole number, makes
        /// byte.Parse throw.
        /// </summary>
        public static Brush ToAssBrush(this string colorString)
        {
            var colors = colorString.Split(',');
            if (colors.Length != 4)
                return new SolidColorBrush(Colors.Black);

            var r = byte.Parse(colors[0]);
            var g = byte.Parse(colors[1]);
            var b = byte.Parse(colors[2]);
            var a = byte.Parse(colors[3]);

            var c = Color.FromArgb(a, r, g, b);
            var brush = new SolidColorBrush(c);

            return brush;
        }

        /// <summary>
        /// Parses like ToAssBrush, but the fourth part is never parsed and alpha is forced to 255.
        /// A fractional fourth part such as 0.5 is therefore accepted, and transparency must be
        /// carried separately through ToAssOpacity.
        /// </summary>
        public static SolidColorBrush ToAssBrushWithoutOpacity(this string colorString)
        {
            var colors = colorString.Split(',');
            if (colors.Length != 4)
                return new SolidColorBrush(Colors.Black);

            var r = byte.Parse(colors[0]);
            var g = byte.Parse(colors[1]);
            var b = byte.Parse(colors[2]);

            var c = Color.FromArgb(255, r, g, b);
            var brush = new SolidColorBrush(c);
            return brush;
        }

        /// <summary>
        /// Converts the fraction to an inverted 0-255 scale: 1 gives 0, 0.5 gives 127.5 and 0 gives
        /// 255. A string without exactly four parts counts as fraction 1 and yields 0.
        /// </summary>
        public static double ToAssOpacity(this string colorString)
        {
            var colors = colorString.Split(',');
            double opacity = 1;
            if (colors.Length == 4)
            {
                // Here the fourth part is a 0-1 fraction, not a byte, and is parsed with the
                // invariant culture.
                opacity = double.Parse(colors[3], CultureInfo.InvariantCulture);
            }

            return 255 - opacity / 1 * 255;
        }

        /// <summary>
        /// Inverse of ToAssOpacity. The 0-255 value becomes a fraction rounded to one decimal, so
        /// 127.5 gives 0.5 and 0 gives 1. Values outside 0-255 are treated as 255, which gives 0.
        /// The fraction is formatted with the invariant culture so the decimal separator stays a
        /// dot.
        /// </summary>
        public static string ConvertAssBrushToString(this SolidColorBrush brush, double opacity)
        {
            if (opacity < 0 || opacity > 255)
            {
                opacity = 255;
            }
            opacity = Math.Round((255 - opacity) / 255,1);
            var r = brush.Color.R;
            var g = brush.Color.G;
            var b = brush.Color.B;

            return $"{r},{g},{b},{opacity.ToString(CultureInfo.InvariantCulture)}";
        }

        public static string ConvertAssBrushToString(this Brush brush, double opacity)
        {
            return ConvertAssBrushToString(brush as SolidColorBrush, opacity);
        }

        /// <summary>
        /// Writes the alpha byte as the fourth part, in the form ToAssBrush reads back rather than
        /// the fraction ToAssOpacity expects. A brush that is not a SolidColorBrush becomes
        /// "0,0,0,0".
        /// </summary>
        public static string ConvertAssBrushToString(this Brush brush)
        {
            if (brush is SolidColorBrush partnerBrush)
            {
                var color = partnerBrush.Color;
                return $"{color.R},{color.G},{color.B},{color.A}";
            }

            return $"0,0,0,0";
        }

        /// <summary>
        /// Runs on a pool thread and blocks it on eventFinish until the completion callback fires.
        /// Success is reported purely by whether a file exists at path. Cancellation is checked in
        /// two places. The progress callback throws once the token is cancelled. Wait throws
        /// OperationCanceledException, which reaches the awaiting caller as an exception.
        /// </summary>
        public static async Task<bool> Download(this string url, string path, Action<int> progressChanged = null, CancellationToken cancellationToken = default)
        {
            return await Task.Run(() =>
            {
                ManualResetEventSlim eventFinish = new ManualResetEventSlim();
                EasyHttp http = new EasyHttp();

                try
                {
                    EasyHttp.ProgressChangedDelegate pc = (sender, args) =>
                    {
                        progressChanged?.Invoke(args.ProgressPercentage);
                        cancellationToken.ThrowIfCancellationRequested();
                    };
                    EasyHttp.CompletedDelegate c = (sender, args) =>
                    {
                        progressChanged?.Invoke(100);
                        eventFinish?.Set();
                    };
                    http.DownloadFileAsync(url, pc, c, true, path);
                }
                catch (Exception e)
                {
                    // Only exceptions thrown while starting the download arrive here. A
                    // TaskCanceledException also cancels the transfer. In every case the wait is
                    // released, so the result comes from the file check.
                    if (e is TaskCanceledException)
                    {
                        http.CancelDownload();
                    }

                    eventFinish?.Set();
                }
                eventFinish.Wait(cancellationToken);
                eventFinish.Dispose();
                eventFinish = null;

                return File.Exists(path);
            });
        }

        /// <summary>
        /// Each public instance property with a non-null value becomes name=value, and only the
        /// value is URL-encoded. Properties A = 1, B = null and C = "x y" give "A=1&amp;C=x+y".
        /// </summary>
        public static string ToQueryString(this object obj)
        {
            var properties = from p in obj.GetType().GetProperties()
                             where p.GetValue(obj, null) != null
                             select p.Name + "=" + HttpUtility.UrlEncode(p.GetValue(obj, null).ToString());

            return String.Join("&", properties.ToArray());
        }

        /// <summary>
        /// Returns occurrence ordinals 0, 1, 2 and so on, not character positions. Each search
        /// resumes after the previous match, so matches never overlap; "aaaa" with "aa" gives [0,
        /// 1].
        /// </summary>
        public static List<int> FindAllOccurrences(this string text, string word)
        {
            var matchList = new List<int>();
            var count = text.IndexOf(word, StringComparison.Ordinal);
            int c = 0;
            while (count != -1)
            {
                matchList.Add(c);
                count = text.IndexOf(word, count + word.Length, StringComparison.Ordinal);
                c++;
            }
            return matchList;
        }

        /// <summary>
        /// occurrence is zero-based and counted the same non-overlapping way as FindAllOccurrences.
        /// For example, "a-a-a" with "a", "b" and 1 gives "a-b-a". An occurrence past the last
        /// match returns text unchanged.
        /// </summary>
        public static string ReplaceOccurrence(this string text, string word, string replacement, int occurrence)
        {
            var count = text.IndexOf(word, StringComparison.Ordinal);
            int c = 0;
            while (count != -1 && c != occurrence)
            {
                count = text.IndexOf(word, count + word.Length, StringComparison.Ordinal);
                c++;
            }

            if (count != -1 && c == occurrence)
            {
                text = text.Remove(count, word.Length).Insert(count, replacement);
            }
            return text;
        }

        /// <summary>
        /// Each timer tick raises progress by one, capped at 100, while actionTask runs on a pool
        /// thread. With the default 500 ms interval, reaching 100 takes 50 seconds. updateProgress
        /// is called from timer threads, not the caller's context. No final 100 is sent when the
        /// action finishes early. An exception from the action propagates through the await, and
        /// the using block still disposes the timer.
        /// </summary>
        public static async Task StartWithProgress(this Action actionTask, Action<int> updateProgress,
        double interval = 500)
        {
            int progress = 0;
            using (var timer = new System.Timers.Timer(interval))
            {
                timer.Elapsed += (sender, e) =>
                {
                    if (progress < 100)
                    {
                        ++progress;
                        updateProgress(progress);
                    }
                };
                timer.Start();
                await Task.Run(() => actionTask());
                timer.Stop();
            }
        }
        /// <summary>
        /// Bilingual returns the source subtitle, the same as OriginalSubtitle. TranslatedSubtitle
        /// returns its OtherSubtitleInfo, or null when the source is null. None and any unknown
        /// value return null.
        /// </summary>
        public static Media.Editing.Model.SubtitleInfo GetPreviewInfo(this Media.Editing.Model.SubtitleInfo sourceSubtitleInfo,int previewSutitleType)
        {
            switch (previewSutitleType)
            {
                case (int)SubtitlePreviewType.None:
                    return null;
                case (int)SubtitlePreviewType.OriginalSubtitle:
                    return sourceSubtitleInfo;
                case (int)SubtitlePreviewType.TranslatedSubtitle:
                    return sourceSubtitleInfo?.OtherSubtitleInfo;
                case (int)SubtitlePreviewType.Bilingual:
                    return sourceSubtitleInfo;
                default:
                    return null;
            }
        }
    }
}
