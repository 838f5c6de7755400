/*
 * Turns a list of subtitle entries into SRT or plain-text content, then passes that text to
 * AssCommon.SaveText to be written out. ToSrt sorts the entries by BeginTime before GetSrtText
 * numbers them, while GetText does its own sorting.
 */
using Zenvitor.Media.Editing.Model;
using System.Collections.Generic;
using System;
using System.Linq;
using System.Text;
using Zenvitor.Media.Editing.Extension;

namespace Zenvitor.Media.Editing.SubtitleEdit
{
    public static class SubtitleCommon
    {
        
        /// <summary>
        /// 生成字幕文件
        /// </summary>
        public static void ToSrt(this List<SubtitleInfo> subtitleInfos,string savePath, Encoding encoding = null)
        {
            // Sorting a copy makes the SRT numbering follow playback order, while calling
            // GetSrtText directly keeps the list's own order.
            AssCommon.SaveText(GetSrtText(subtitleInfos.OrderBy(o => o.BeginTime).ToList()), savePath, encoding);
        }

        /// <summary>
        /// 生成srt字幕文件的文字
        /// </summary>
        public static string GetSrtText(this List<SubtitleInfo> subtitleInfos)
        {
            // {0} is the cue number, {1} and {2} are the start and end times, {3} is the text and
            // {4} is a newline, so each cue ends with a blank line.
            string strContent = @"{0}{4}{1} --> {2}{4}{3}{4}{4}";
            var strBuilder = new StringBuilder();
            int index = 1;
            foreach (var item in subtitleInfos)
            {
                strBuilder.AppendFormat(strContent, index, item.BeginTime.Tohhmmssfff(), item.EndTime.Tohhmmssfff(), item.FinalText, Environment.NewLine);
                index++;
            }
            // Trim removes the final blank line and any whitespace at the edges, and exactly one
            // blank line is then put back.
            return strBuilder.ToString().Trim() + Environment.NewLine + Environment.NewLine;
        }
        //------------------------------txt---------------------------------
        /// <summary>
        /// 生成TXT字幕文件
        /// </summary>
        public static void ToTxt(this List<SubtitleInfo> subtitleInfos, string savePath, Encoding encoding = null)
        {
            AssCommon.SaveText(GetText(subtitleInfos), savePath, encoding);
        }

        /// <summary>
        /// 生成txt字幕文件的文字
        /// </summary>
        public static string GetText(this List<SubtitleInfo> subtitleInfos)
        {
            StringBuilder sb = new StringBuilder();
            // OrderBy is stable, so entries with equal start times keep their input order, and the
            // caller's list is left unchanged.
            subtitleInfos.OrderBy(o => o.BeginTime).ToList().ForEach(item =>
            {
                // Only the text is written, one entry per line, without any timing.
                sb.Append(item.FinalText + Environment.NewLine);
            });
            return sb.ToString();
        }
    }
}
