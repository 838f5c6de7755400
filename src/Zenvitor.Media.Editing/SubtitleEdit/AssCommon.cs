/*
 * Turns the editor's subtitle list into Advanced SubStation Alpha scripts and hands them to
 * MediaLib, either as a preview file written to disk or as a cached script string. Every path goes
 * through GetAssStyle: it loads each subtitle's text and id into the shared static segmentStyle,
 * then calls GetParagraph and GetBackgroundParagraph to build dialogue events. ToText then writes
 * the styles and events out as a full script. When backgrounds are drawn as separate vector
 * shapes, each text box is measured first and its size stored on the SubtitleInfo, so the later
 * background paragraph can size its rounded rectangle. segmentStyle is reused by every call, which
 * overwrites its AssText, OnlyId, AssWidth and AssHeight.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Text;
using System.Text.RegularExpressions;
using HorizontalAlignment = System.Windows.Forms.HorizontalAlignment;

namespace Zenvitor.Media.Editing.SubtitleEdit
{
    /// <summary>
    /// 类名：AssCommon
    /// 功能：ass字幕处理算法，主要是格式化ass格式
    /// </summary>
    public static class AssCommon
    {
        /// <summary>
        /// 配置编辑器缩放比例
        /// </summary>
        public static Double EditorPercent = 1;

        /// <summary>
        /// 配置编辑器ass样式
        /// </summary>
        public static Model.SegmentText segmentStyle { get; set; } = new Model.SegmentText();

        /// <summary>
        /// 缓存的Ass字幕文件名字
        /// </summary>
        public static string CacheName;

        /// <summary>
        /// Runs once before the class is first used, so every paragraph built from segmentStyle
        /// starts with a visible black stroke of thickness 1.5 unless a caller changes
        /// StrokeDataStyle; GetBord then yields xbord = ybord = 1.5.
        /// </summary>
        static AssCommon()
        {
            segmentStyle.StrokeDataStyle.ShowStroke = true;
            segmentStyle.StrokeDataStyle.Stroke = System.Windows.Media.Brushes.Black;
            segmentStyle.StrokeDataStyle.StrokeThickness = 1.5;
        }

        #region 预览ass字幕

        /// <summary>
        /// 设置预览ass字幕文件
        /// </summary>
        /// <param name="isSingleBackgroud">是否单一背景。true单一，false用多个slide表示背景</param>
        public static void SetPreviewAss(this List<Model.SubtitleInfo> subtitleInfos, Size assSize = new Size(), bool isSingleBackgroud = true, bool calculateSize = true)
        {
            // Single-background mode writes one script file through ToAss and points the preview
            // at it. The cache is cleared first in both modes, so only the preview carries the
            // script.
            if (isSingleBackgroud)
            {
                MediaLib.SetCacheAss("");

                // An empty list writes no file and instead passes an empty string to the preview.
                if (subtitleInfos.Count > 0)
                {
                    // Sorting by BeginTime fixes the event order, and GetAssStyle numbers Layer in
                    // that same order, so a later-starting subtitle always gets a higher layer
                    // than an earlier one.
                    subtitleInfos.OrderBy(o => o.BeginTime).ToList().ToAss(assSize);
                    // CacheName is created by ToAss on its first call and reused afterwards, so
                    // the preview is always pointed at the same path, whose content is overwritten
                    // each time.
                    MediaLib.SetPreviewAss(CacheName);
                }
                else
                {
                    MediaLib.SetPreviewAss("");
                }
            }
            else //特殊处理有底色情况
            {
                // Background mode may need two render passes, because the background shapes depend
                // on measured text sizes.
                SetPreviewAssWithBackground(subtitleInfos, assSize, calculateSize);
            }
        }

        /// <summary>
        /// 设置预览ass字幕文件——有背景的时候
        /// </summary>
        private static void SetPreviewAssWithBackground(this List<Model.SubtitleInfo> subtitleInfos, Size assSize = new Size(), bool calculateSize = true)
        {
            //清楚文件缓存
            MediaLib.SetCacheAss("");

            if (subtitleInfos.Count > 0)
            {
                // Two passes are made when calculateSize is true. The first writes the script with
                // hidden box backgrounds and loads it into the preview. RefreshBackgroundSize then
                // measures each event and stores its size. With calculateSize false, the AssWidth
                // and AssHeight already on each SubtitleInfo are used as they are.
                if (calculateSize)
                {
                    subtitleInfos.OrderBy(o => o.BeginTime).ToList().ToAss(assSize, false);
                    MediaLib.SetPreviewAss(CacheName);
                    // GetAssEventSize receives only canvas size, time and id, not a script, so
                    // this measurement depends on the file loaded into the preview on the line
                    // above.
                    subtitleInfos.RefreshBackgroundSize(assSize);
                }

                // The second pass rebuilds the file, so the background paragraphs use the AssWidth
                // and AssHeight just stored on each SubtitleInfo.
                subtitleInfos.OrderBy(o => o.BeginTime).ToList().ToAss(assSize, false);
                MediaLib.SetPreviewAss(CacheName);
            }
            else
            {
                MediaLib.SetPreviewAss("");
            }
        }

        /// <summary>
        /// 更新底色大小
        /// </summary>
        /// <param name="subtitleInfos"></param>
        /// <param name="assSize"></param>
        private static void RefreshBackgroundSize(this List<Model.SubtitleInfo> subtitleInfos, Size assSize)
        {
            // Measures each subtitle in the currently loaded preview and copies the result onto
            // the SubtitleInfo.
            float time = 0;

            foreach (Model.SubtitleInfo info in subtitleInfos)
            {
                // The sample time is the middle of the track span divided by the frame rate; for
                // example, TrackLeft 100 and TrackWidth 50 at FrameRate 25 give (100 + 25) / 25 =
                // 5.0.
                time = (float)((info.TrackLeft + info.TrackWidth / 2) / EditeOperate.Instance.FrameRate);
                // Only text and id change between iterations, so every subtitle is measured with
                // the same style settings held in segmentStyle.
                segmentStyle.AssText = info.FinalText;
                segmentStyle.OnlyId = info.OnlyId;

                SetSelfEditorValue(segmentStyle, time, assSize);

                // Stored so that GetAssStyle's background branch can size each subtitle's
                // rectangle.
                info.AssWidth = segmentStyle.AssWidth;
                info.AssHeight = segmentStyle.AssHeight;
            }
        }

        /// <summary>
        /// 更新底色大小
        /// </summary>
        /// <param name="subtitleInfos"></param>
        /// <param name="assSize"></param>
        private static void RefreshCatchBackgroundSize(this List<Model.SubtitleInfo> subtitleInfos, Size assSize)
        {
            // Unlike RefreshBackgroundSize, this measures each subtitle on its own through
            // CalculateSize, which renders a standalone one-event script. It needs no preview
            // file, which is why the cache paths use it.
            Size size = Size.Empty;

            foreach (Model.SubtitleInfo info in subtitleInfos)
            {
                segmentStyle.AssText = info.FinalText;
                segmentStyle.OnlyId = info.OnlyId;

                // CalculateSize returns an empty Size when the measurement is out of range, so
                // AssWidth and AssHeight become 0 in that case.
                size = CalculateSize(segmentStyle, assSize);

                info.AssWidth = size.Width;
                info.AssHeight = size.Height;
            }
        }

        /// <summary>
        /// 清空ass预览缓存
        /// </summary>
        public static void SetEmptyAss()
        {
            // Clears both the cached script and the preview source in one call.
            MediaLib.SetCacheAss("");
            MediaLib.SetPreviewAss("");
        }
        #endregion

        #region 转文件缓存
        /// <summary>
        /// 设置底层ass字幕文件
        /// </summary>
        public static void SetCacheAss(this List<Model.SubtitleInfo> subtitleInfos, Size assSize = new Size(), bool isSingleBackgroud = true, bool calculateSize = true)
        {
            // The background variant does its own null check, so the dispatch comes first.
            if (!isSingleBackgroud)
            {
                SetCacheAssWithBackground(subtitleInfos, assSize, calculateSize);
                return;
            }

            if (subtitleInfos == null)
            {
                // A null list clears the cache instead of throwing.
                MediaLib.SetCacheAss("");
                return;
            }

            List<SsaStyle> ssaStyles = new List<SsaStyle>();
            List<Paragraph> paragraphs = new List<Paragraph>();
            // With both flags true, each subtitle yields a zero-size background paragraph followed
            // by its text paragraph; three subtitles give six events, with layers 1 to 6.
            AssCommon.GetAssStyle(subtitleInfos, ref ssaStyles, ref paragraphs, true, true);

            MediaLib.SetCacheAss(ToText(ssaStyles, paragraphs, assSize));
        }

        /// <summary>
        /// 设置底层ass字幕文件
        /// </summary>
        private static void SetCacheAssWithBackground(this List<Model.SubtitleInfo> subtitleInfos, Size assSize = new Size(), bool calculateSize = true)
        {
            if (subtitleInfos == null)
            {
                MediaLib.SetCacheAss("");
                return;
            }

            List<SsaStyle> ssaStyles = new List<SsaStyle>();
            List<Paragraph> paragraphs = new List<Paragraph>();

            if (calculateSize)
            {
                // Sizes must be on each SubtitleInfo before GetAssStyle reads them for the
                // background shapes.
                RefreshCatchBackgroundSize(subtitleInfos, assSize);
            }

            // With both flags false, background shapes are emitted only when
            // segmentStyle.BackgroundDataStyle.ShowBackground is set, and the text paragraphs hide
            // their own box background.
            GetAssStyle(subtitleInfos, ref ssaStyles, ref paragraphs, false, false);

            MediaLib.SetCacheAss(ToText(ssaStyles, paragraphs, assSize));
        }

        /// <summary>
        /// 设置单个字幕的底层ass字幕文件
        /// </summary>
        public static void SetCacheAss(this Model.SubtitleInfo subtitleInfo, Size assSize = new Size(), bool isSingleBackgroud = true)
        {
            if (!isSingleBackgroud)
            {
                SetCacheAssWithBackground(subtitleInfo, assSize);
                return;
            }

            // Wraps the single subtitle in a list so the list-based GetAssStyle can be reused
            // unchanged.
            List<Model.SubtitleInfo> subtitleInfos = new List<Model.SubtitleInfo>();
            subtitleInfos.Add(subtitleInfo);

            List<SsaStyle> ssaStyles = new List<SsaStyle>();
            List<Paragraph> paragraphs = new List<Paragraph>();
            GetAssStyle(subtitleInfos, ref ssaStyles, ref paragraphs, true, true);

            MediaLib.SetCacheAss(ToText(ssaStyles, paragraphs, assSize));
        }

        /// <summary>
        /// 设置单个字幕的底层ass字幕文件——有背景的时候
        /// </summary>
        private static void SetCacheAssWithBackground(this Model.SubtitleInfo subtitleInfo, Size assSize = new Size())
        {
            List<Model.SubtitleInfo> subtitleInfos = new List<Model.SubtitleInfo>();
            subtitleInfos.Add(subtitleInfo);

            List<SsaStyle> ssaStyles = new List<SsaStyle>();
            List<Paragraph> paragraphs = new List<Paragraph>();

            // Unlike the list overload, this always measures; there is no calculateSize switch.
            RefreshCatchBackgroundSize(subtitleInfos, assSize);

            GetAssStyle(subtitleInfos, ref ssaStyles, ref paragraphs, false, false);

            MediaLib.SetCacheAss(ToText(ssaStyles, paragraphs, assSize));
        }

        /// <summary>
        /// 定义ass字幕文档
        /// </summary>
        /// <param name="subtitleInfos">所有字幕的集合</param>
        /// <param name="ssaStyles">ass字幕样式集合</param>
        /// <param name="paragraphs">每段ass字幕文档</param>
        /// <param name="isSingleBackgroud">是否单一背景。true单一，false用多个slide表示背景</param>
        /// <param name="isSetEmptyBackgroud">是否统一背景。true统一，false每个字幕都有自己的背景</param>
        internal static void GetAssStyle(List<Model.SubtitleInfo> subtitleInfos, ref List<SsaStyle> ssaStyles, ref List<Paragraph> paragraphs, bool isSingleBackgroud = true, bool isSetEmptyBackgroud = false)
        {
            // An empty list leaves both ref lists untouched; ToText then returns an empty string
            // because there are no paragraphs.
            if (subtitleInfos.Count == 0) return;

            // ssaStyles is replaced with a fresh pair of styles, while paragraphs (see the end of
            // this method) is appended to rather than replaced.
            ssaStyles = GetSsaStyles();

            double startTime = 0.0;
            double endTime = 0.0;
            Paragraph paragraph = null;
            // Paragraphs are collected here and only copied into the ref list after layers are
            // renumbered.
            List<Paragraph> paragraphsList = new List<Paragraph>();

            if (isSingleBackgroud)
            {
                // The paragraphs are built inside Lib.CurrentDispatcher.Invoke; the lambda writes
                // the captured startTime, endTime and paragraph locals and the shared
                // segmentStyle.
                Lib.CurrentDispatcher.Invoke(new Action(() =>
                {
                    subtitleInfos.ForEach(info =>
                    {
                        // Each background placeholder gets the subtitle's BackgroundOnlyId as its
                        // Actor and the same time span as its text.
                        if (isSetEmptyBackgroud)
                        {
                            startTime = info.BeginTime;
                            endTime = info.EndTime;

                            // Zeroing the size makes GetBackgroundParagraph build a path from
                            // these values; with AssWidth 0, for example, x1 = -20 and x2 = 0.
                            segmentStyle.AssText = "";
                            segmentStyle.OnlyId = info.BackgroundOnlyId;
                            segmentStyle.AssWidth = 0;
                            segmentStyle.AssHeight = 0;

                            paragraph = GetBackgroundParagraph(segmentStyle, startTime, endTime);
                            paragraphsList.Add(paragraph);
                        }

                        startTime = info.BeginTime;
                        endTime = info.EndTime;

                        segmentStyle.AssText = info.FinalText;
                        segmentStyle.OnlyId = info.OnlyId;

                        // With isSingleBackgroud true, the text paragraph uses the real background
                        // opacity for its own box or background tags.
                        paragraph = GetParagraph(segmentStyle, startTime, endTime, false, isSingleBackgroud);
                        paragraphsList.Add(paragraph);
                    });
                }));
            }
            else
            {
                Lib.CurrentDispatcher.Invoke(new Action(() =>
                {
                    // The ShowBackground test reads the shared segmentStyle, not the subtitle, so
                    // one setting decides for all subtitles whether background shapes are emitted.
                    subtitleInfos.ForEach(info =>
                    {
                        //先获取背景，再输出字幕
                        if (segmentStyle.BackgroundDataStyle.ShowBackground)
                        {
                            startTime = info.BeginTime;
                            endTime = info.EndTime;

                            segmentStyle.AssText = "";
                            segmentStyle.OnlyId = info.BackgroundOnlyId;
                            // Uses the sizes stored earlier by RefreshBackgroundSize or
                            // RefreshCatchBackgroundSize.
                            segmentStyle.AssWidth = info.AssWidth;
                            segmentStyle.AssHeight = info.AssHeight;

                            paragraph = GetBackgroundParagraph(segmentStyle, startTime, endTime);
                            paragraphsList.Add(paragraph);
                        }

                        startTime = info.BeginTime;
                        endTime = info.EndTime;

                        segmentStyle.AssText = info.FinalText;
                        segmentStyle.OnlyId = info.OnlyId;

                        // isSingleBackgroud is false here, so GetParagraph writes FE alpha for the
                        // text's own background; the separate shape carries the visible color.
                        paragraph = GetParagraph(segmentStyle, startTime, endTime, false, isSingleBackgroud);
                        paragraphsList.Add(paragraph);
                    });
                }));
            }

            // Layers are renumbered from 1 in list order, overriding the AssLayer that the
            // paragraph builders set. ASS draws higher layers on top, so each background sits
            // under its text and later subtitles sit over earlier ones. For example, two subtitles
            // with backgrounds give layers 1 (bg A), 2 (text A), 3 (bg B) and 4 (text B).
            int trackLayer = 1;
            paragraphsList.ForEach(info => { info.Layer = trackLayer++; });

            // Appends, so any paragraphs the caller already had remain ahead of the new ones.
            paragraphs.AddRange(paragraphsList);
        }

        /// <summary>
        /// 将List对象格式化为ass
        /// </summary>
        /// <param name="subtitleInfos"></param>
        /// <param name="assSize"></param>
        /// <param name="isSingleBackgroud"></param>
        internal static void ToAss(this List<Model.SubtitleInfo> subtitleInfos, Size assSize, bool isSingleBackgroud = true)
        {
            List<SsaStyle> ssaStyles = new List<SsaStyle>();
            List<Paragraph> paragraphs = new List<Paragraph>();
            // isSetEmptyBackgroud keeps its default of false, so no zero-size placeholder
            // paragraphs are emitted here.
            AssCommon.GetAssStyle(subtitleInfos, ref ssaStyles, ref paragraphs, isSingleBackgroud);

            string result = ToText(ssaStyles, paragraphs, assSize);

            // The file name is generated once per process as TempDir\Ass\Video{guid}.ass and
            // reused for every later write.
            if (string.IsNullOrWhiteSpace(CacheName))
            {
                CacheName = EditeOperate.Instance.TempDir + "\\Ass\\Video" + Guid.NewGuid().ToString() + ".ass";
            }

            // Creates the Ass folder under TempDir the first time, so the write below does not
            // fail on a missing directory.
            if (!Directory.Exists(Path.GetDirectoryName(CacheName)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(CacheName));
            }

            // SaveText opens with FileMode.Create, so each call replaces the whole file.
            result.SaveText(CacheName);
        }

        /// <summary>
        /// 生成正在编辑字幕的宽度和高度
        /// </summary>
        /// <param name="textItem"></param>
        /// <param name="time"></param>
        /// <param name="assSize"></param>
        internal static void SetSelfEditorValue(this Model.SegmentText textItem, float time, Size assSize)
        {
            // The canvas size is cast to int, so fractional sizes are truncated, for example
            // 1920.7 becomes 1920.
            var subtitleSize = MediaLib.GetAssEventSize((int)assSize.Width, (int)assSize.Height, time, textItem.OnlyId);

            // A measured Top of 3000 or more is not used as a size, and both dimensions are set to
            // 0.
            if (textItem != null && subtitleSize.Top < 3000)
            {
                // Width and height are the extents of the measured rectangle; for example, Left
                // 100 and Right 340 give AssWidth 240.
                textItem.AssWidth = subtitleSize.Right - subtitleSize.Left;
                textItem.AssHeight = subtitleSize.Bottom - subtitleSize.Top;
            }
            else
            {
                textItem.AssWidth = 0;
                textItem.AssHeight = 0;
            }
        }

        /// <summary>
        /// 根据Ass画布大小计算字幕框字幕大小
        /// </summary>
        /// <param name="segmentText">字幕文本</param>
        /// <param name="assSize">字幕画布大小</param>
        /// <returns>字幕框的大小</returns>
        public static Size CalculateSize(this Model.SegmentText segmentText, Size assSize)
        {
            // Builds a one-event script from the given segment alone, spanning 0 to 3000, with
            // isSingleBackgroud true, so the measurement does not depend on any loaded preview.
            Paragraph pr = GetParagraph(segmentText, 0, 3000, false, true);

            string fileText = ToText(GetSsaStyles(), new List<Paragraph>() { pr }, assSize);

            if (fileText != "")
            {
                // The script text is passed directly to MediaLib, with 2 as the time argument and
                // the segment's OnlyId identifying the event.
                SubtitleSize infoSize = MediaLib.GetAssPreviewSize((int)assSize.Width, (int)assSize.Height, 2, segmentText.OnlyId, fileText);
                // Any extent below 0 or above 10000 returns an empty Size; for example, Left 50
                // and Right 30 give -20, so the result is (0, 0).
                return ((infoSize.Right - infoSize.Left) < 0 || (infoSize.Bottom - infoSize.Top) < 0 || (infoSize.Right - infoSize.Left) > 10000 || (infoSize.Bottom - infoSize.Top) > 10000) ? new Size() : new Size(infoSize.Right - infoSize.Left, infoSize.Bottom - infoSize.Top);
            }
            else
            {
                return new Size();
            }
        }

        #region 构建ass

        /// <summary>
        /// 获取ass样式
        /// </summary>
        /// <returns></returns>
        internal static List<SsaStyle> GetSsaStyles()
        {
            // GetParagraph builds style names as "myStyleBorder" plus "1" or "3", so these two
            // names must stay in step with it. In ASS, BorderStyle 1 means outline with shadow and
            // 3 means an opaque box; Alignment 2 is bottom centre.
            return new List<SsaStyle>()
            {
                new SsaStyle()
                {
                    Name = "myStyleBorder1",
                    BorderStyle = "1",
                    Alignment = "2"
                },
                new SsaStyle()
                {
                    Name = "myStyleBorder3",
                    BorderStyle = "3",
                    Alignment = "2"
                }
            };
        }

        /// <summary>
        /// 生成paragraph
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="startTime"></param>
        /// <param name="endTime"></param>
        /// <param name="isUseMotion"></param>
        /// <param name="isSingleBackgroud"></param>
        /// <returns></returns>
        internal static Paragraph GetParagraph(this Model.SegmentText segmentText, double startTime, double endTime, bool isUseMotion = false, bool isSingleBackgroud = true)
        {
            // borderStyle starts at "1" and is set to "3" only in the background-only case further
            // down.
            string borderStyle = "1";//1表示有动画背景，3表示静态背景
            string position = "";

            //处理静态背景和动态背景占位
            if (segmentText.ArrangementMode == 3)
            {
                // ArrangementMode 3 anchors the text at the bottom (\an1 to \an3, in keypad
                // layout); any other mode anchors it at the top (\an7 to \an9). An alignment
                // outside Left, Center and Right adds no \an tag.
                switch (segmentText.Alignment)
                {
                    case HorizontalAlignment.Left:
                        position = @"\an1";
                        break;
                    case HorizontalAlignment.Center:
                        position = @"\an2";
                        break;
                    case HorizontalAlignment.Right:
                        position = @"\an3";
                        break;
                    default:
                        break;
                }
            }
            else
            {
                switch (segmentText.Alignment)
                {
                    case HorizontalAlignment.Left:
                        position = @"\an7";
                        break;
                    case HorizontalAlignment.Center:
                        position = @"\an8";
                        break;
                    case HorizontalAlignment.Right:
                        position = @"\an9";
                        break;
                    default:
                        break;
                }
            }

            Double xbord = 0;
            Double ybord = 0;

            // GetBord leaves both values at 0 when there is no stroke and not the background-only
            // case.
            GetBord(segmentText, ref xbord, ref ybord); //获取边框大小

            // The border is scaled by AssPersent / EditorPercent and rounded to three places;
            // stroke 1.5 with AssPersent 0.5 and EditorPercent 1 gives \xbord0.75\ybord0.75. The
            // font size below is scaled the same way from FontSize + 3, so 20 becomes \fs23 when
            // both factors are 1.
            position += string.Format(@"\xbord{0}\ybord{1}", Math.Round(xbord / EditorPercent * segmentText.AssPersent, 3), Math.Round(ybord / EditorPercent * segmentText.AssPersent, 3));

            //缩放
            position += string.Format(@"\fscx{0}\fscy{1}", Math.Round(segmentText.ScaleX * 100, 3), Math.Round(segmentText.ScaleY * 100, 3));

            //字体
            position += @"\fn" + FontFamilyName(segmentText.FontFamily);

            //字体尺寸
            position += string.Format(@"\fs{0}", (Single)Math.Round((segmentText.FontSize + 3) / EditorPercent * segmentText.AssPersent, 3));

            //字间距
            if (segmentText.TextSpace > 0)
            {
                // Spacing and line spacing tags are added only for positive values; zero or
                // negative values fall back to the style defaults.
                position += string.Format(@"\fsp{0}", segmentText.TextSpace);
            }

            //行间距
            if (segmentText.LineSpace > 0)
            {
                position += string.Format(@"\linespace{0}", segmentText.LineSpace);
            }

            //文字颜色
            if (segmentText.Foreground != null)
            {
                // ToAss16Color gives BGR hex. The alpha tag that follows writes TextOpacity in
                // hex, so 128 becomes \1a&H80.
                position += @"\1c&H" + ToAss16Color(segmentText.Foreground) + @"&";
            }

            //文字透明度
            position += string.Format(@"\1a&H{0:X}", Convert.ToInt32(segmentText.TextOpacity));

            // Background with neither stroke nor shadow uses the opaque-box style. The box fill
            // comes from \3c, so the background color goes there instead of a stroke color.
            if (segmentText.BackgroundDataStyle.ShowBackground && !segmentText.StrokeDataStyle.ShowStroke && !segmentText.ShadowDataStyle.ShowShadow) //有背景颜色没有描边 有背景颜色没阴影
            {
                borderStyle = "3";

                position += @"\3c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&";

                // With a single background, the box shows the real opacity. Otherwise the box is
                // made transparent because GetBackgroundParagraph draws the background as its own
                // shape.
                if (isSingleBackgroud)
                {
                    position += string.Format(@"\3a&H{0:X}", Convert.ToInt32(segmentText.BackgroundDataStyle.BackgroundOpacity));
                }
                else
                {
                    position += string.Format(@"\3a&H{0:X}", "FE"); //背景透明，使用slide模拟背景的时候，将背景文字活动框的背景设为透明
                }
            }
            else //borderStyle为1的第一种情况
            {
                // Every other combination uses the outline style, with stroke, second stroke,
                // shadow and background each adding their own tags.
                borderStyle = "1";

                if (segmentText.StrokeDataStyle.ShowStroke) //有描边
                {
                    // In the outline style, \3c and \3a carry the stroke color and alpha.
                    position += @"\3c&H" + ToAss16Color(segmentText.StrokeDataStyle.Stroke) + @"&"; //描边颜色
                    position += string.Format(@"\3a&H{0:X}", Convert.ToInt32(segmentText.StrokeDataStyle.StrokeOpacity)); //描边透明度
                }

                // Second-stroke tags are written only when the first stroke is also shown.
                if (segmentText.StrokeDataStyle.ShowStroke && segmentText.SecondStrokeDataStyle.ShowStroke)
                {
                    position += string.Format(@"\oo_bord{0}", segmentText.SecondStrokeDataStyle.StrokeThickness); //第二描边粗细
                    position += @"\5c&H" + ToAss16Color(segmentText.SecondStrokeDataStyle.Stroke) + @"&"; //第二描边颜色
                    position += string.Format(@"\5a&H{0:X}", Convert.ToInt32(segmentText.SecondStrokeDataStyle.StrokeOpacity)); //第二描边透明度
                }

                if (segmentText.ShadowDataStyle.ShowShadow) //有阴影
                {
                    // Shadow without stroke forces a 1-pixel border with FF alpha, leaving only
                    // the shadow visible around the glyphs.
                    if (!segmentText.StrokeDataStyle.ShowStroke) //没有描边 只有阴影 去掉阴影边缘
                    {
                        position += @"\xbord1\ybord1\3c&H758994\3a&HFF";
                    }

                    position += @"\4c&H" + ToAss16Color(segmentText.ShadowDataStyle.ShadowColor) + @"&"; //阴影颜色
                    position += string.Format(@"\4a&H{0:X}", Convert.ToInt32(segmentText.ShadowDataStyle.ShadowOpacity)); //阴影透明度
                    // ShadowFuzzy is written into \blur without scaling; the offsets below come
                    // from GetShad's angle and distance.
                    position += string.Format(@"\blur{0}", segmentText.ShadowDataStyle.ShadowFuzzy); //阴影模糊

                    Double xShad = 0;
                    Double yShad = 0;
                    GetShad(segmentText, ref xShad, ref yShad);
                    position += string.Format(@"\xshad{0}\yshad{1}", xShad, yShad);
                }

                if (segmentText.BackgroundDataStyle.ShowBackground) //有背景
                {
                    Double xbordTemp = 0;
                    Double ybordTemp = 0;
                    // GetBackgroundBord sets the padding; for example, stroke 2 with no second
                    // stroke and no shadow gives \x_bord12\y_bord5.
                    GetBackgroundBord(segmentText, ref xbordTemp, ref ybordTemp);
                    position += string.Format(@"\x_bord{0}\y_bord{1}", xbordTemp, ybordTemp);

                    position += @"\6c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&"; //背景颜色


                    if (isSingleBackgroud)
                    {
                        position += string.Format(@"\6a&H{0:X}", Convert.ToInt32(segmentText.BackgroundDataStyle.BackgroundOpacity));
                    }
                    else
                    {
                        position += string.Format(@"\6a&H{0:X}", "FE"); //背景透明，使用slide模拟背景的时候，将背景文字活动框的背景设为透明
                    }
                }
                else //无描边 无阴影 无背景 borderStyle为1
                {
                    // Text with no stroke, shadow or background gets a default shadow whose alpha
                    // follows TextOpacity.
                    if (borderStyle == "1" && !segmentText.ShadowDataStyle.ShowShadow && !segmentText.StrokeDataStyle.ShowStroke)
                    {
                        position += string.Format(@"\4c&H758994&\shad1\4a&H{0:X}", Convert.ToInt32(segmentText.TextOpacity)); //设置阴影效果
                    }
                }

                // With no background, the same padding and color tags are still written, but
                // \6a&HFF keeps that layer invisible.
                if (!segmentText.BackgroundDataStyle.ShowBackground)
                {
                    Double xbordTemp = 0;
                    Double ybordTemp = 0;
                    GetBackgroundBord(segmentText, ref xbordTemp, ref ybordTemp);
                    position += string.Format(@"\x_bord{0}\y_bord{1}", xbordTemp, ybordTemp);
                    position += @"\6c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&";
                    position += @"\6a&HFF";
                }
            }

            //字体加粗
            if (segmentText.IsBold)
            {
                position += @"\b1";
            }

            //字体倾斜
            if (segmentText.IsItalic)
            {
                position += @"\i1";
            }

            //字体下划线
            if (segmentText.IsUnderline)
            {
                position += @"\u1";
            }

            //字体旋转
            if (segmentText.Angle != 0)
            {
                // The angle is inverted before writing; Angle 30 gives \fr330, which ASS turns
                // counter-clockwise and matches 30 degrees clockwise.
                position += string.Format(@"\fr{0}", 360 - segmentText.Angle);
            }

            // All override tags go into one {...} block in front of the text.
            if (position != "")
            {
                position = "{" + position + "}";
            }

            // Layer is taken from AssLayer here but is overwritten by GetAssStyle's renumbering.
            // Margins come from AssRect X, AssRect Y and AssRight, and Actor carries OnlyId, which
            // MediaLib's size queries use to find the event.
            return new Paragraph
            {
                Text = position + TextManage(segmentText),
                Layer = segmentText.AssLayer,
                Actor = segmentText.OnlyId,
                Style = "myStyleBorder" + borderStyle,
                StartTime = new TimeCode(startTime),
                EndTime = new TimeCode(endTime),
                MarginL = string.Format("{0}", segmentText.AssRect.X),
                MarginV = string.Format("{0}", segmentText.AssRect.Y),
                MarginR = string.Format("{0}", segmentText.AssRight)
            };
        }

        /// <summary>
        /// 生成背景paragraph
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="startTime"></param>
        /// <param name="endTime"></param>
        /// <returns></returns>
        internal static Paragraph GetBackgroundParagraph(this Model.SegmentText segmentText, double startTime, double endTime)
        {
            string position = "";

            // Background shapes always use the bottom anchors \an1 to \an3, whatever the
            // ArrangementMode.
            switch (segmentText.Alignment)
            {
                case HorizontalAlignment.Left:
                    position = @"\an1";
                    break;
                case HorizontalAlignment.Center:
                    position = @"\an2";
                    break;
                case HorizontalAlignment.Right:
                    position = @"\an3";
                    break;
            }

            // \p1 switches to vector drawing mode, and border and shadow are turned off so only
            // the filled shape renders.
            position += @"\bord0\shad0\p1";

            //背景颜色
            position += @"\c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&";
            // The fill, secondary and outline colors are all set to the background color so every
            // part of the shape shares one color.
            position += @"\2c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&";
            position += @"\3c&H" + ToAss16Color(segmentText.BackgroundDataStyle.BackgroundColor) + @"&";

            // When hidden, the shape is still emitted with FE alpha on every color, so the event
            // count and layers stay the same.
            if (segmentText.BackgroundDataStyle.ShowBackground)
            {
                position += string.Format(@"\1a&H{0:X}&", Convert.ToInt32(segmentText.BackgroundDataStyle.BackgroundOpacity));
                position += string.Format(@"\2a&H{0:X}&", Convert.ToInt32(segmentText.BackgroundDataStyle.BackgroundOpacity));
                position += string.Format(@"\3a&H{0:X}&", Convert.ToInt32(segmentText.BackgroundDataStyle.BackgroundOpacity));
            }
            else
            {
                position += @"\1a&HFE&";
                position += @"\2a&HFE&";
                position += @"\3a&HFE&";
            }

            if (position != "")
            {
                position = "{" + position + "}";
            }

            // cv is the corner size; it is used as both the x and y inset of the path's start
            // point.
            Double cv = 20;

            // For AssWidth 200 and AssHeight 60, x1 = 180, x2 = 200, y1 = 40 and y2 = 60.
            Double x0 = 0; Double x1 = segmentText.AssWidth - cv; Double x2 = segmentText.AssWidth;
            // With those values the path below reads m 20 0 l 180 0 b 200 0 200 0 200 20 … ending
            // back at 20 0. Each bezier has both control points on the corner, which rounds it.
            Double y0 = 0; Double y1 = segmentText.AssHeight - cv; Double y2 = segmentText.AssHeight;

            //圆角矩形路径
            string text = string.Format("m {0} {1} l {2} {1} b {3} {1} {3} {1} {3} {0} l {3} {4} b {3} {5} {3} {5} {2} {5} l {0} {5} b {6} {5} {6} {5} {6} {4} l {6} {0} b {6} {1} {6} {1} {0} {1}", cv, y0, x1, x2, y1, y2, x0);

            Double xbord = 0;
            Double ybord = 0;
            GetBackgroundBord(segmentText, ref xbord, ref ybord);

            // The shape is shifted up by the vertical padding; AssRect.Y 500 with ybord 3 gives
            // MarginV 497, so the rectangle starts above the padded text.
            Double marginV = segmentText.AssRect.Y - ybord;
            Double marginL = segmentText.AssRect.X;

            return new Paragraph
            {
                Text = position + text,
                Layer = segmentText.AssLayer,
                Style = "*Default",
                Actor = segmentText.OnlyId,
                StartTime = new TimeCode(startTime),
                EndTime = new TimeCode(endTime),
                MarginL = string.Format("{0}", marginL),
                MarginV = string.Format("{0}", marginV),
                MarginR = string.Format("{0}", segmentText.AssRight)
            };
        }

        /// <summary>
        /// 将ass格式化为记事本字符串
        /// </summary>
        /// <param name="ssaStyles"></param>
        /// <param name="paragraphs"></param>
        /// <param name="assSize"></param>
        /// <returns></returns>
        public static string ToText(List<SsaStyle> ssaStyles, List<Paragraph> paragraphs, Size assSize)
        {
            // With no paragraphs, the result is an empty string rather than a header-only script.
            if (paragraphs.Count() == 0)
                return "";

            // Placeholder {0} receives the serialized styles and {1}/{2} the canvas size used as
            // PlayResX/PlayResY. AdvancedSubStationAlpha.DefaultStyle is placed ahead of the
            // generated styles.
            string TextFormat = "[Script Info]\r\n; This is an Advanced Sub Station Alpha v4+ script.\r\nTitle: VideoEditor\r\nScriptType: v4.00+\r\nCollisions: Normal\r\nPlayResX: {1}\r\nPlayResY: {2}\r\nPlayDepth: 0\r\nWrapStyle: 0\r\nScaledBorderAndShadow: No  \r\n\r\n[V4+ Styles]\r\nFormat: Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, Encoding\r\n" + AdvancedSubStationAlpha.DefaultStyle + "\r\n{0}\r\n\r\n[Events]\r\nFormat: Layer, Start, End, Style, Name, MarginL, MarginR, MarginV, Effect, Text";

            // Milliseconds are divided by 10 to fill the two-digit centisecond field that ASS time
            // stamps use.
            const string TimeFormat = "{0}:{1:00}:{2:00}.{3:00}";

            // Argument {9} is the layer and {2} the text, so the fields come out in the order of
            // the Events Format line: Layer, Start, End, Style, Name, margins, Effect, Text.
            const string CommentFormat = "Comment: {9},{0},{1},{3},{4},{5},{6},{7},{8},{2}";

            const string DialogueFormat = "Dialogue: {9},{0},{1},{3},{4},{5},{6},{7},{8},{2}";

            StringBuilder line = new StringBuilder();
            bool found = false;
            List<string> nameList = new List<string>();


            // The same field list as the header's Format line is passed to ToRawAss so each style
            // line follows that column order.
            string styleFormat = @"Format: Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, Encoding";
            StringBuilder v4Style = new StringBuilder();

            ssaStyles.ForEach(o =>
            {
                v4Style.AppendLine(o.ToRawAss(styleFormat));
            });

            line.AppendLine(string.Format(TextFormat, v4Style.ToString(), assSize.Width, assSize.Height));

            foreach (var p in paragraphs)
            {
                string start = string.Format(TimeFormat, p.StartTime.Hours, p.StartTime.Minutes, p.StartTime.Seconds, p.StartTime.Milliseconds / 10);
                string end = string.Format(TimeFormat, p.EndTime.Hours, p.EndTime.Minutes, p.EndTime.Seconds, p.EndTime.Milliseconds / 10);
                // Style starts as "Default". An Extra value replaces it only when found and
                // nameList allow, and a non-empty p.Style then overrides both.
                string style = "Default";
                if (!string.IsNullOrEmpty(p.Extra))
                {
                    if (found && nameList.Contains(p.Extra))
                    {
                        style = p.Extra;
                    }
                }

                if (!string.IsNullOrEmpty(p.Style))
                {
                    style = p.Style;
                }

                string name = "";
                if (!string.IsNullOrEmpty(p.Actor))
                {
                    name = p.Actor;
                }

                // Empty margins are written as "0" so every Dialogue line keeps its full column
                // count.
                string marginL = "0";
                if (!string.IsNullOrEmpty(p.MarginL))
                {
                    marginL = p.MarginL;
                }

                string marginR = "0";
                if (!string.IsNullOrEmpty(p.MarginR))
                {
                    marginR = p.MarginR;
                }

                string marginV = "0";
                if (!string.IsNullOrEmpty(p.MarginV))
                {
                    marginV = p.MarginV;
                }

                string effect = "";
                if (!string.IsNullOrEmpty(p.Effect))
                {
                    effect = p.Effect;
                }

                // Comment events are written with the same field layout but a "Comment:" prefix
                // instead of "Dialogue:".
                if (p.IsComment)
                {
                    line.AppendLine(string.Format(CommentFormat, start, end, AdvancedSubStationAlpha.FormatText(p), style, name, marginL, marginR, marginV, effect, p.Layer));
                }
                else
                {
                    line.AppendLine(string.Format(DialogueFormat, start, end, AdvancedSubStationAlpha.FormatText(p), style, name, marginL, marginR, marginV, effect, p.Layer));
                }
            }

            // Trimming and then appending one newline makes the script end with exactly one line
            // break.
            return line.ToString().Trim() + Environment.NewLine;
        }

        #region 构建ass帮助函数
        /// <summary>
        /// 文本处理，主要处理文本中的换行
        /// </summary>
        /// <param name="segmentText"></param>
        /// <returns></returns>
        internal static string TextManage(this Model.SegmentText segmentText)
        {
            // Converts only bare \n to \r\n; existing \r\n pairs are left alone, so "a\nb\r\nc"
            // becomes "a\r\nb\r\nc".
            return Regex.Replace(segmentText.AssText, @"(?<!\r)\n", "\r\n");
        }

        /// <summary>
        /// 获取ass样式的线条宽度
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="xbord"></param>
        /// <param name="ybord"></param>
        internal static void GetBord(this Model.SegmentText segmentText, ref Double xbord, ref Double ybord)
        {
            // The background-only test must match GetParagraph's borderStyle rule, or the \xbord
            // values would not fit the chosen style.
            string BorderStyle = (segmentText.BackgroundDataStyle.ShowBackground && !segmentText.StrokeDataStyle.ShowStroke && !segmentText.ShadowDataStyle.ShowShadow ? "3" : "1");

            if (BorderStyle == "3")
            {
                // The opaque box gets fixed padding of 12 horizontally and 3 vertically. Otherwise
                // the stroke thickness is used; with neither, the caller's values stay as they
                // are.
                xbord = 12; ybord = 3;
            }
            else
            {
                if (segmentText.StrokeDataStyle.ShowStroke)
                {
                    xbord = ybord = segmentText.StrokeDataStyle.StrokeThickness;
                }
            }
        }

        /// <summary>
        /// 获取字体名称
        /// </summary>
        /// <param name="fontFamily"></param>
        /// <returns></returns>
        internal static string FontFamilyName(this FontFamily fontFamily)
        {
            // A null family falls back to "Arial".
            if (fontFamily == null) return "Arial";

            try
            {
                string source = Convert.ToString(fontFamily);

                // A family whose source contains both '#' and "file:" is loaded from the font file
                // named by the part before '#', and that file's first Win32 family name is used.
                if (source.Split('#').Count() > 1 && source.Contains("file:"))
                {
                    GlyphTypeface glyphTypeface = new GlyphTypeface(new Uri(source.Split('#')[0]));
                    return glyphTypeface?.Win32FamilyNames.FirstOrDefault().Value;
                }
                else
                {
                    // Other families use their Source string as the name.
                    return fontFamily.Source;
                }
            }
            catch (Exception)
            {
                // If the file cannot be read or parsed, the first of the family's localized names
                // is used instead.
                return fontFamily.FamilyNames.Values.FirstOrDefault();
            }
        }

        /// <summary>
        /// 获取ass字体阴影
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="xShad"></param>
        /// <param name="yShad"></param>
        internal static void GetShad(this Model.SegmentText segmentText, ref Double xShad, ref Double yShad)
        {
            // Converts ShadowAngle (degrees) and ShadowDistance into x and y offsets. In each
            // 45-degree band the larger component equals the distance and the other is distance ×
            // tan(angle from the nearest axis), rounded to two places; Math.PI / (180 / a) is a in
            // radians. The signs run (+,+) for 0–90, (−,+) for 90–180, (−,−) for 180–270 and (+,−)
            // for 270–360. Angles below 0 or above 360 match no branch and leave the caller's
            // values unchanged.
            if (segmentText.ShadowDataStyle.ShadowAngle == 0) //0度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance;
                yShad = 0;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 0 && segmentText.ShadowDataStyle.ShadowAngle <= 45) //0度—45度   
            {
                // With distance 10 and angle 30: x = 10 and y = 10 × tan 30° = 5.77.
                xShad = segmentText.ShadowDataStyle.ShadowDistance;

                yShad = Math.Round(xShad * (Math.Tan(Math.PI / (180 / segmentText.ShadowDataStyle.ShadowAngle))), 2);
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 45 && segmentText.ShadowDataStyle.ShadowAngle < 90) //46度—89度
            {
                // With distance 10 and angle 60: y = 10 and x = 10 × tan(90° − 60°) = 5.77.
                yShad = segmentText.ShadowDataStyle.ShadowDistance;

                xShad = Math.Round(yShad * (Math.Tan(Math.PI / (180 / (90 - segmentText.ShadowDataStyle.ShadowAngle)))), 2);
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle == 90) //90度
            {
                xShad = 0;
                yShad = segmentText.ShadowDataStyle.ShadowDistance;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 90 && segmentText.ShadowDataStyle.ShadowAngle <= 135) //90度—135度
            {
                yShad = segmentText.ShadowDataStyle.ShadowDistance;
                // With distance 10 and angle 120: y = 10 and x = −(10 × tan 30°) = −5.77.
                xShad = Math.Round(yShad * (Math.Tan(Math.PI / (180 / (segmentText.ShadowDataStyle.ShadowAngle - 90)))), 2) * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 135 && segmentText.ShadowDataStyle.ShadowAngle < 180) //136度—179度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance;
                yShad = Math.Round(xShad * (Math.Tan(Math.PI / (180 / (180 - segmentText.ShadowDataStyle.ShadowAngle)))), 2);
                xShad = xShad * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle == 180)//180度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance * -1;
                yShad = 0;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 180 && segmentText.ShadowDataStyle.ShadowAngle <= 225)//181—225度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance;
                // With distance 10 and angle 210: x = −10 and y = −(10 × tan 30°) = −5.77.
                yShad = Math.Round(xShad * (Math.Tan(Math.PI / (180 / (segmentText.ShadowDataStyle.ShadowAngle - 180)))), 2) * -1;
                xShad = xShad * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 225 && segmentText.ShadowDataStyle.ShadowAngle < 270)//226度—269度
            {
                yShad = segmentText.ShadowDataStyle.ShadowDistance;
                xShad = Math.Round(yShad * (Math.Tan(Math.PI / (180 / (270 - segmentText.ShadowDataStyle.ShadowAngle)))), 2) * -1;
                yShad = yShad * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle == 270)//270度
            {
                xShad = 0;
                yShad = segmentText.ShadowDataStyle.ShadowDistance * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 270 && segmentText.ShadowDataStyle.ShadowAngle <= 315)//271—315度
            {
                yShad = segmentText.ShadowDataStyle.ShadowDistance;
                // With distance 10 and angle 300: y = −10 and x = 10 × tan 30° = 5.77.
                xShad = Math.Round(yShad * (Math.Tan(Math.PI / (180 / (segmentText.ShadowDataStyle.ShadowAngle - 270)))), 2);
                yShad = yShad * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle > 315 && segmentText.ShadowDataStyle.ShadowAngle < 360)//315—359度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance;
                yShad = Math.Round(xShad * (Math.Tan(Math.PI / (180 / (360 - segmentText.ShadowDataStyle.ShadowAngle)))), 2) * -1;
            }
            else if (segmentText.ShadowDataStyle.ShadowAngle == 360)//360度
            {
                xShad = segmentText.ShadowDataStyle.ShadowDistance;
                yShad = 0;
            }
        }

        /// <summary>
        /// 获取背景线条宽度
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="xbord"></param>
        /// <param name="ybord"></param>
        internal static void GetBackgroundBord(this Model.SegmentText segmentText, ref Double xbord, ref Double ybord)
        {
            // Background-only gives fixed padding of 10 by 3. Otherwise, with stroke or shadow,
            // ybord = 3 + stroke + second stroke (only when the first is on) + shadow distance,
            // and xbord = ybord + 7. For example, stroke 1.5, second 2 and distance 4 give ybord
            // 10.5 and xbord 17.5. With neither, the caller's values are kept.
            if (segmentText.BackgroundDataStyle.ShowBackground && !segmentText.StrokeDataStyle.ShowStroke && !segmentText.ShadowDataStyle.ShowShadow)
            {
                xbord = 10; ybord = 3;
            }
            else
            {
                if (segmentText.StrokeDataStyle.ShowStroke || segmentText.ShadowDataStyle.ShowShadow)
                {
                    Double v2 = 3;
                    if (segmentText.StrokeDataStyle.ShowStroke)
                    {
                        v2 += segmentText.StrokeDataStyle.StrokeThickness;

                        if (segmentText.SecondStrokeDataStyle.ShowStroke)
                        {
                            v2 += segmentText.SecondStrokeDataStyle.StrokeThickness;
                        }
                    }

                    if (segmentText.ShadowDataStyle.ShowShadow)
                    {
                        v2 += segmentText.ShadowDataStyle.ShadowDistance;
                    }

                    ybord = v2;
                    xbord = 10 + (ybord - 3);
                }
            }
        }

        /// <summary>
        /// 移动文字
        /// </summary>
        /// <param name="segmentText"></param>
        /// <param name="isUseMotion"></param>
        /// <returns></returns>
        internal static string ToMotionText(this Model.SegmentText segmentText, bool isUseMotion = false)
        {
            Double x = 0;
            Double y = 0;

            GetBackgroundBord(segmentText, ref x, ref y);

            // The padding is scaled like the other sizes: multiplied by AssPersent and divided by
            // EditorPercent.
            Double dX = x / EditorPercent * segmentText.AssPersent;
            Double dY = y / EditorPercent * segmentText.AssPersent;

            // For example, AssRect at (100, 200) with background-only padding 10 by 3 and both
            // factors 1 gives \pos(110,203).
            Double realPosX = Math.Round(segmentText.AssRect.X + dX, 3);
            Double realPosY = Math.Round(segmentText.AssRect.Y + dY, 3);

            //设置Ass位置属性
            string tempPosition = "";

            if (!isUseMotion)
            {
                tempPosition += string.Format(@"\pos({0},{1})", realPosX, realPosY);
            }
            else
            {
                tempPosition += string.Format(@"\pos({0},{1})", realPosX, realPosY);
            }

            return tempPosition;
        }

        #endregion

        /// <summary>
        /// 将记事本文件保存为文本
        /// </summary>
        /// <param name="text"></param>
        /// <param name="fileName"></param>
        /// <param name="encoding"></param>
        public static void SaveText(this string text, string fileName, Encoding encoding = null)
        {
            // Without an encoding, Encoding.UTF8 is used, which makes StreamWriter write a
            // byte-order mark. FileMode.Create truncates any existing file, and FileShare.Read
            // lets readers open it during the write.
            encoding = encoding ?? Encoding.UTF8;
            using (FileStream fileStream = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Read))
            {
                using (StreamWriter streamWriter = new StreamWriter(fileStream, encoding))
                {
                    streamWriter.Write(text);
                }
            }
        }

        /// <summary>
        /// 将颜色代码转化为ass颜色代码
        /// </summary>
        /// <param name="brush"></param>
        /// <returns></returns>
        public static string ToAss16Color(this Brush brush)
        {
            // A brush that is not a SolidColorBrush, or is null, throws during the cast or the
            // Color read; the catch below then returns an empty string.
            try
            {
                //BGR
                var solidBrush = (SolidColorBrush)brush;
                // Color.FromArgb yields an unnamed color, so ToHtml gives the #RRGGBB form with
                // alpha dropped.
                var colorcode = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(solidBrush.Color.A, solidBrush.Color.R, solidBrush.Color.G, solidBrush.Color.B));
                string buildColor = "";
                if (colorcode.Length == 7) //16进制 颜色代码
                {
                    buildColor = colorcode.Substring(1, 6);
                }
                else if (colorcode.Length == 9)
                {
                    buildColor = colorcode.Substring(3, 6);
                }
                if (buildColor != "")
                {
                    // The RGB pairs are reversed into ASS's BBGGRR order; for example, #FF8000
                    // becomes 0080FF.
                    return buildColor.Substring(4, 2) + buildColor.Substring(2, 2) + buildColor.Substring(0, 2);
                }

                return buildColor;
            }
            catch (System.Exception)
            {
                return "";
            }
        }

        #endregion
    }
    #endregion
}
