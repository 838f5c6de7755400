/*
 * Saves and restores AI subtitle work for each video under App.AppDataDir/SubtitleRecords, keyed
 * by the hash string that FileExt.GetMD5HashString returns for the source media path. Each video
 * has a <hash>.json SubtitleRecord next to a <hash> folder that holds one <lang>.srt per
 * translation, plus style.json and thumbnail.png. Extension methods on VideoAISubtitleViewModel
 * tie these together: LoadSubtitleInfo rebuilds the view model from that folder and record, and
 * SaveRecord writes the record, style and SRT files back before running the model's record
 * command. LoadAllRecords lists saved records whose videos still exist, and LimitSrt gates a
 * feature behind login and VIP activation. A small line-based SRT parser and writer handles the
 * subtitle text, and LoadSubtitles recovers the language codes that SaveSubtitles used as file
 * names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Newtonsoft.Json;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Static extension helpers; they keep no state of their own, and every path is rebuilt from
    /// App.AppDataDir and the hashed source path on each call.
    /// </summary>
    public static class SubtileHelper
    {
        /// <summary>
        /// 对字幕进行限制
        /// </summary>
        /// <returns></returns>
        public static async Task<bool> LimitSrt()
        {
            // A logged-out user gets the login window first, so the IsLogin check below sees the
            // result of that login attempt.
            if (!VipInfo.IsLogin)
            {

                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow(false, false, false);
            }

            //refresh
            if (VipInfo.IsLogin)
            {
                // Refreshes activation state from the server only for a logged-in user, so
                // IsActived below is current rather than cached.
                await VipInfo.RefreshActiveInfo();
            }
            else
            {
                return false; // 没有登录
            }

            if (VipInfo.IsActived)
            {
                return true;
            }

            // Offers the purchase page through the dialog callback; activation is refreshed only
            // when ShowCancel returns true, and otherwise the older IsActived value is returned.
            if (MessageDialogHelper.ShowCancel("", LangEx.Get("VipTip"), LangEx.Get("OpenVipToOutput"), () => VipInfo.DoPurchase(""))) //打开VIP支付页
            {
                await VipInfo.RefreshActiveInfo();
            }
           


            // Returns true only for an activated account, either activated already or after the
            // purchase flow refreshed it.
            return VipInfo.IsActived; //返回激活状态
        }
        
        #region 加载字幕信息
        /// <summary>
        /// Rebuilds the view model from saved data. Subtitles, the stored record, the style and the
        /// shown languages are restored only when the record JSON exists and at least one SRT was
        /// found; in every other branch a fresh SubtitleRecord is built from the source file's name
        /// and duration.
        /// </summary>
        internal static void LoadSubtitleInfo(this VideoAISubtitleViewModel vm)
        {
            string filePath = vm.SourceItem.DescriptionBase.FullPath;
            // This hash names both the <hash>.json record and the <hash> folder, so every reader
            // and writer must hash the same path to find the same files.
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            var jsonPath = System.IO.Path.Combine(newSaveDirPath, md5Path + ".json");
            // The JSON record must exist before any SRT files are read; SRTs with no record are
            // ignored here.
            if (System.IO.File.Exists(jsonPath))
            {
                var infos = LoadSubtitles(filePath);
                // Each SRT file becomes one TranslateInfo, so an empty or missing folder leaves
                // TranslateInfos untouched and skips the restore below.
                if (infos.Count > 0)
                {
                    vm.TranslateInfos.Clear();
                    infos.ForEach(info =>
                    {
                        //为了转换
                        info.SubtitleList.ForEach(o =>
                        {
                            // Subtitles parsed from SRT carry no track width, so the view's
                            // current TotalWidth is set on each one before it is added.
                            o.MaxTrackWidth = vm.TotalWidth;
                        });
                        vm.TranslateInfos.Add(info);
                        //原始语言刷新一下
                        vm.RefreshLangtranslated(info.Lang);
                    });
                }

                // The record is restored only when subtitles were found; otherwise the else branch
                // starts a new record.
                if (infos.Count > 0)
                {
                    string content = File.ReadAllText(jsonPath);
                    SubtitleRecord record = JsonConvert.DeserializeObject<SubtitleRecord>(content);
                    // A record whose stored FilePath differs from the current path is replaced
                    // with a new one, so a hash match alone is not enough to restore it.
                    if (record != null && record.FilePath == filePath)
                    {
                        vm.SubtitleRecord = record;

                    }
                    else
                    {
                        // The fallback record takes the display name from the file name without
                        // extension, for example "clip" from "D:\v\clip.mp4", and the duration in
                        // seconds from the source item.
                        vm.SubtitleRecord = new SubtitleRecord()
                        {
                            FilePath = filePath,
                            //用文件文件名
                            DisplayName = Path.GetFileNameWithoutExtension(filePath),
                            Duration = vm.SourceItem.DescriptionBase.DurationValue.TotalSeconds,
                        };
                    }

                    //鉴定样式是否是有的
                    SegmentText segmentText = LoadStyle(filePath);
                    if (segmentText != null)
                    {
                        vm.SegmentStyle = segmentText;
                    }

                    // CurrnetLang holds a comma-separated pair as written by FreshSaveRecordJson;
                    // for example "en,zh" shows en with zh as the second language, and "en" shows
                    // en alone with an empty second language.
                    var langs = vm.SubtitleRecord.CurrnetLang.Split(',');
                    if (langs.Count() == 2)
                    {
                        vm.SwitchLangShow(langs[0], langs[1]);
                    }
                    else
                    {
                        vm.SwitchLangShow(langs[0], "");
                    }
                    

                    // The language picker is hidden because restored subtitles already fix the
                    // languages.
                    vm.ShowLangSelect = false;
                }
                else
                {
                    // A record file exists but no SRT files were found, so a fresh record is used
                    // and the language picker stays as it was.
                    vm.SubtitleRecord = new SubtitleRecord()
                    {
                        FilePath = filePath,
                        //用文件文件名
                        DisplayName = Path.GetFileNameWithoutExtension(filePath),
                        Duration = vm.SourceItem.DescriptionBase.DurationValue.TotalSeconds,
                    };
                }
            }
            else
            {
                // No saved record for this video: start a new record from the source file's name
                // and duration.
                vm.SubtitleRecord = new SubtitleRecord()
                {
                    FilePath = filePath,
                    //用文件文件名
                    DisplayName = Path.GetFileNameWithoutExtension(filePath),
                    Duration = vm.SourceItem.DescriptionBase.DurationValue.TotalSeconds,
                };
            }
        }
        #endregion


        #region 保存工作

        /// <summary>
        /// Save order: record JSON (which also starts a thumbnail), style, then all SRTs, awaited
        /// before the record command runs. Being async void, callers cannot await it; completion is
        /// signalled only by IsSaving turning false.
        /// </summary>
        internal static async void SaveRecord(this VideoAISubtitleViewModel vm)
        {
            var filePath = vm.SourceItem.DescriptionBase.FullPath;
            //保存窗口的一个记录
            FreshSaveRecordJson(vm.SourceItem ,vm.SubtitleRecord, vm.CurrentLang);

            //+字幕样式
            SaveStyle(vm.SegmentStyle, filePath);
            //保存字幕
            await vm.TranslateInfos.ToList().SaveSubtitles(filePath);

            //退出前保存记录
            vm.RecordEnterCommand.Execute(null);

            // Cleared only after the SRT writes and the record command have finished, so the UI
            // stays in its saving state until then.
            vm.IsSaving = false;
        }
        /// <summary>
        /// Removes a video's saved work on a background task, so the call returns before the files
        /// are gone.
        /// </summary>
        internal static void DeleteRecord(this SubtitleRecord record)
        {
            //这里需要删除原始数据
            Task.Run(() =>
            {
                // Rebuilds the same hashed paths that the save methods use, so the record is found
                // from its stored FilePath alone.
                var filePath = record.FilePath;
                var md5Path = FileExt.GetMD5HashString(filePath, false, true);
                var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
                var jsonPath = System.IO.Path.Combine(newSaveDirPath, md5Path + ".json");
                //删除json
                if (System.IO.File.Exists(jsonPath))
                {
                    System.IO.File.Delete(jsonPath);
                }
                //删除文件夹
                var objectDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
                if (System.IO.Directory.Exists(objectDirPath))
                {
                    // Recursive delete removes the SRT files, style.json and thumbnail.png
                    // together with their folder.
                    System.IO.Directory.Delete(objectDirPath, true);
                }
            });
        }
        /// <summary>
        /// 保存记录
        /// </summary>
        /// <param name="trackItem"></param>
        /// <param name="subtitleRecord"></param>
        /// <param name="currentLang"></param>
        internal static void FreshSaveRecordJson(this TrackItem trackItem, SubtitleRecord subtitleRecord, string currentLang)
        {
            // Writes the record for a track and stores currentLang in it. It also creates the
            // video folder and starts thumbnail capture, and it stamps CreateTimeStr with a
            // 17-digit timestamp including milliseconds, but only when the field is exactly the
            // empty string.
            string filePath = trackItem.DescriptionBase.FullPath;
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }
            var objectDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(objectDirPath))
            {
                System.IO.Directory.CreateDirectory(objectDirPath);
            }

            //添加缩略图
            trackItem.SaveThumbnail();


            //添加josn
            var jsonPath = System.IO.Path.Combine(newSaveDirPath, md5Path + ".json");
            //记录下主语言
            subtitleRecord.CurrnetLang = currentLang;


            // Only an empty string counts as unset; a record that already has a timestamp keeps
            // its creation time when saved again.
            if (subtitleRecord.CreateTimeStr == "")
            {
                subtitleRecord.CreateTimeStr = DateTime.Now.ToString("yyyyMMddHHmmssfff");
            }

            // The JSON file is overwritten in full on each save; the record is not merged with
            // what is already on disk.
            string jsonContent = JsonConvert.SerializeObject(subtitleRecord, Formatting.Indented);

            System.IO.File.WriteAllText(jsonPath, jsonContent);
        }
        /// <summary>
        /// Rewrites a record that is already loaded, using its own FilePath; unlike the TrackItem
        /// overload it starts no thumbnail, leaves CurrnetLang as it is, and stamps a 14-digit
        /// timestamp without milliseconds.
        /// </summary>
        internal static void FreshSaveRecordJson(this SubtitleRecord subtitleRecord)
        {
            string filePath = subtitleRecord.FilePath;
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }

            var objectDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(objectDirPath))
            {
                System.IO.Directory.CreateDirectory(objectDirPath);
            }

            if (subtitleRecord.CreateTimeStr == "")
            {
                subtitleRecord.CreateTimeStr = DateTime.Now.ToString("yyyyMMddHHmmss");
            }

            var jsonPath = System.IO.Path.Combine(newSaveDirPath, md5Path + ".json");
            string jsonContent = JsonConvert.SerializeObject(subtitleRecord, Formatting.Indented);

            System.IO.File.WriteAllText(jsonPath, jsonContent);
        }
        /// <summary>
        /// 序列化Json， 缩略图
        /// </summary>
        /// <param name="vm"></param>
        internal static void SaveRecordJson(this VideoAISubtitleViewModel vm)
        {
            // Writes a first record only when none exists yet, and only then assigns it to
            // vm.SubtitleRecord; an existing JSON file is left as it is, although folder creation
            // and thumbnail capture still run.
            var trackItem = vm.SourceItem;
            string filePath = trackItem.DescriptionBase.FullPath;
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }

            var objectDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(objectDirPath))
            {
                System.IO.Directory.CreateDirectory(objectDirPath);
            }

            //添加缩略图
            trackItem.SaveThumbnail();


            //添加josn
            var jsonPath = System.IO.Path.Combine(newSaveDirPath, md5Path + ".json");

            if (!System.IO.File.Exists(jsonPath))
            {
                //当字幕文件不存在时
                SubtitleRecord subtitleRecord = new SubtitleRecord();

                subtitleRecord.CurrnetLang = vm.CurrentLang;
                subtitleRecord.FilePath = trackItem.DescriptionBase.FullPath;
                // Integer division by 1000000 drops any remainder from the task duration.
                subtitleRecord.Duration = trackItem.Task.duration / 1000000;
                //用文件文件名
                subtitleRecord.DisplayName = Path.GetFileNameWithoutExtension(trackItem.DescriptionBase.FullPath);
                vm.SubtitleRecord = subtitleRecord;

                string jsonContent = JsonConvert.SerializeObject(subtitleRecord, Formatting.Indented);

                System.IO.File.WriteAllText(jsonPath, jsonContent);
            }
        }


        #endregion


        /// <summary>
        /// 读取所有的记录
        /// </summary>
        /// <returns></returns>
        public static List<SubtitleRecord> LoadAllRecords()
        {
            // Gathers every saved record whose source file still exists on disk and attaches its
            // thumbnail. The result is sorted by comparing CreateTimeStr strings in descending
            // order, so timestamps of the same fixed width come out newest first.
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            List<SubtitleRecord> subtitles = new List<SubtitleRecord>();
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                return subtitles;
            }

            // Only top-level *.json files are records; the per-video folders hold SRT and style
            // files and are not searched.
            String[] files = System.IO.Directory.GetFiles(newSaveDirPath, "*.json", SearchOption.TopDirectoryOnly);

            foreach (var item in files)
            {
                string content = File.ReadAllText(item);
                SubtitleRecord subtitleRecord = JsonConvert.DeserializeObject<SubtitleRecord>(content);
                // Records for deleted or moved source files are skipped here but stay on disk.
                if (File.Exists(subtitleRecord.FilePath))
                {
                    //添加缩略图
                    subtitles.Add(subtitleRecord);

                    var md5Path = FileExt.GetMD5HashString(subtitleRecord.FilePath, false, true);
                    var thumbnailPath = System.IO.Path.Combine(newSaveDirPath, md5Path, "thumbnail.png");

                    if (System.IO.File.Exists(thumbnailPath))
                    {
                        // A thumbnail already on disk is loaded at once, on the calling thread.
                        subtitleRecord.Thumbnail = ImageHelper.GetBitmapImage(thumbnailPath);
                    }
                    else
                    {
                        //异步加载啊
                        Task.Run(() =>
                        {
                            // The missing thumbnail is captured at time 0 at height 150 on a
                            // background thread, and the image is then set on the UI thread
                            // through the Dispatcher, so it appears after this method has
                            // returned.
                            MediaLib.CapturePicture(subtitleRecord.FilePath, thumbnailPath, 0, 150);

                            App.Current.Dispatcher.Invoke(() => subtitleRecord.Thumbnail = ImageHelper.GetBitmapImage(thumbnailPath));
                        });
                    }
                }
            }
            
            return subtitles.OrderByDescending(o => o.CreateTimeStr).ToList();
        }




        #region 保存字幕


        /// <summary>
        /// Writes one language's subtitles to &lt;hash&gt;/&lt;lang&gt;.srt, creating the folders
        /// first; the language code becomes the file name that LoadSubtitles later reads back as
        /// the language.
        /// </summary>
        private static void SaveSubtitles(this List<SubtitleInfo> subtitleInfos, string lang, string filePath)
        {
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            //暂定存放路径
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }
            var userItemSaveDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(userItemSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(userItemSaveDirPath);
            }

            var saveSrtPath = System.IO.Path.Combine(userItemSaveDirPath, lang + ".srt");

            subtitleInfos.SaveSRT(saveSrtPath);

        }


        /// <summary>
        /// Saves one translation under its own Lang, so two TranslateInfos with the same Lang write
        /// to the same file and the last one wins.
        /// </summary>
        public static void SaveSubtitles(this TranslateInfo translateInfo, string filePath)
        {
            string lang = translateInfo.Lang; //lang 
            SaveSubtitles(translateInfo.SubtitleList, lang, filePath);
        }
        /// <summary>
        /// Writes every translation one after another on a single pool thread; awaiting this keeps
        /// callers such as SaveRecord from moving on until all SRT files are written.
        /// </summary>
        public static async Task SaveSubtitles(this List<TranslateInfo> translateInfos, string filePath)
        {

            await Task.Run(() =>
            {
                translateInfos.ForEach(o => SaveSubtitles(o, filePath));
            });
        }


        /// <summary>
        /// Builds one TranslateInfo per &lt;lang&gt;.srt in the video folder, taking the language
        /// from the file name and the display name from LangHelper.GetConvertName. A missing folder
        /// gives an empty list, and the order follows what Directory.GetFiles returns.
        /// </summary>
        public static List<TranslateInfo> LoadSubtitles(this string filePath)
        {

            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            //暂定存放路径
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");

            var userItemSaveDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);

            if (!System.IO.Directory.Exists(userItemSaveDirPath))
            {
                return new List<TranslateInfo>();
            }
            List<TranslateInfo> translateInfos = new List<TranslateInfo>();

            String[] srtFiles = System.IO.Directory.GetFiles(userItemSaveDirPath, "*.srt", SearchOption.TopDirectoryOnly);

            foreach (var item in srtFiles)
            {
                var lang = Path.GetFileNameWithoutExtension(item);

                var list = item.LoadSRT();

                TranslateInfo translateInfo = new TranslateInfo();
                translateInfo.Lang = lang;
                translateInfo.Name = LangHelper.GetConvertName(lang);
                translateInfo.SubtitleList.AddRange(list);


                translateInfos.Add(translateInfo);
            }

            return translateInfos;
        }



        /// <summary>
        /// Parses SRT text as a small state machine: the first non-blank line of a block is the
        /// index, the next line that matches the time pattern sets start and end, and later
        /// non-blank lines are text. A blank line closes the block, and the check after the loop
        /// closes a last block that has no trailing blank line.
        /// </summary>
        public static List<SubtitleInfo> LoadSRT(this string srtPath)
        {

            List<SubtitleInfo> subtitleInfos = new List<SubtitleInfo>();

            // A missing file gives an empty list instead of an exception.
            if (!File.Exists(srtPath))
            {
                return subtitleInfos;
            }

            string[] lines = File.ReadAllLines(srtPath);
            int index = 0;
            long start = 0;
            long end = 0;
            bool hasTime = false;
            string text = string.Empty;
            List<string> lastLines = new List<string>();
            foreach (var line in lines)
            {
                if (string.IsNullOrWhiteSpace(line)) //如果是空行
                {
                    // Blank lines between blocks, or several in a row, do nothing while index is
                    // 0.
                    if (index > 0)  //分割上一个字幕
                    {
                        // Text lines are joined with Environment.NewLine, so a two-line cue stays
                        // two lines in one SubtitleInfo.
                        text = string.Join(Environment.NewLine, lastLines);
                        subtitleInfos.Add(new SubtitleInfo(start, end, text));

                        //最后再清空
                        lastLines.Clear();
                        index = 0;
                        text = string.Empty;
                        start = 0;
                        end = 0;
                        hasTime = false;
                    }
                }
                else
                {
                    if (index == 0)   //如果index没有用
                    {
                        // The first non-blank line of a block must be an integer; any other text
                        // makes int.Parse throw and stops the load.
                        index = int.Parse(line);
                    }
                    else if (!hasTime) //如果时间刻度没有用
                    {
                        // 1
                        // 00 : 00:19, 682 -- > 00 : 00:22, 129
                        // 我下班了
                        // 所以我们 新加坡 最大的光指示牌
                        const string t1 = @"(\d{2}:\d{2}:\d{2},\d{3}) --> (\d{2}:\d{2}:\d{2},\d{3})";        //带单位的
                        // Only exact "hh:mm:ss,mmm --> hh:mm:ss,mmm" lines match. A non-matching
                        // line is dropped and hasTime stays false, so the next line is tried as
                        // the time line again.
                        Match match = Regex.Match(line, t1);
                        if (match.Success)
                        {
                            // The SRT comma is turned into a dot so TimeSpan.Parse accepts it;
                            // "00:00:19,682" becomes 19682 ms, and "00:00:22,129" becomes 22129
                            // ms.
                            TimeSpan t1Value = TimeSpan.Parse(match.Groups[1].Value.Replace(',', '.'));
                            TimeSpan t2Value = TimeSpan.Parse(match.Groups[2].Value.Replace(',', '.'));

                            start = (long)t1Value.TotalMilliseconds;
                            end = (long)t2Value.TotalMilliseconds;
                            hasTime = true;
                        }
                    }
                    else
                    {
                        // Lines after the time line are gathered until the next blank line, so a
                        // cue's text may span any number of lines.
                        lastLines.Add(line);
                    }
                }
            }

            // Closes a last block when the file does not end with a blank line; without this the
            // final cue would be lost.
            if (index > 0)  //分割上一个字幕
            {
                text = string.Join(Environment.NewLine, lastLines);
                subtitleInfos.Add(new SubtitleInfo(start, end, text));

                //最后再清空
                lastLines.Clear();
                index = 0;
                text = string.Empty;
                start = 0;
                end = 0;
                hasTime = false;
            }

            return subtitleInfos;
        }



        /// <summary>
        /// Writes cues in list order and numbers them from 1 whatever their stored order. Each
        /// block is index, time line, text and a blank line, in UTF-8, which is the layout LoadSRT
        /// reads.
        /// </summary>
        public static void SaveSRT(this List<SubtitleInfo> subtitleInfos, string srtPath)
        {
            //大部分都有限删除一次吧
            if (File.Exists(srtPath))
            {
                // The old file is deleted first, so each save fully replaces the language's SRT.
                File.Delete(srtPath);
            }

            using (StreamWriter writer = new System.IO.StreamWriter(srtPath, false, UTF8Encoding.UTF8))
            {
                for (int i = 0; i < subtitleInfos.Count; i++)
                {
                    var item = subtitleInfos[i];
                    writer.WriteLine(i + 1);
                    // Milliseconds are formatted in the SRT style with a comma; for example
                    // BeginTime 19682 becomes "00:00:19,682".
                    writer.WriteLine(TimeSpan.FromMilliseconds(item.BeginTime).ToString(@"hh\:mm\:ss\,fff")
                        + " --> "
                        + TimeSpan.FromMilliseconds(item.EndTime).ToString(@"hh\:mm\:ss\,fff"));
                    writer.WriteLine(item.Text);
                    writer.WriteLine();//空一个换行
                }
            }
        }
        #endregion


        #region 风格保存或者加载
        /// <summary>
        /// Serializes the segment style to &lt;hash&gt;/style.json, creating the folders first and
        /// overwriting any earlier style.
        /// </summary>
        public static void SaveStyle(this SegmentText segementStyle, string filePath)
        {
            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            //暂定存放路径
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }
            var userItemSaveDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(userItemSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(userItemSaveDirPath);
            }

            var saveStyleJsonPath = System.IO.Path.Combine(userItemSaveDirPath, "style.json");
            string jsonContent = JsonConvert.SerializeObject(segementStyle, Formatting.Indented);

            System.IO.File.WriteAllText(saveStyleJsonPath, jsonContent);
        }
        /// <summary>
        /// Returns a new default SegmentText when the source file or its style.json is missing;
        /// otherwise it returns the deserialized saved style.
        /// </summary>
        public static SegmentText LoadStyle(this string filePath)
        {
            if (!File.Exists(filePath))
            {
                return new SegmentText();
            }

            var md5Path = FileExt.GetMD5HashString(filePath, false, true);
            //暂定存放路径
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            var userItemSaveDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            var styleJsonPath = System.IO.Path.Combine(userItemSaveDirPath, "style.json");
            if (!System.IO.File.Exists(styleJsonPath))
            {
                return new SegmentText();
            }
            string content = File.ReadAllText(styleJsonPath);

            return JsonConvert.DeserializeObject<SegmentText>(content);
        }


        #endregion


        /// <summary>
        /// Starts a one-time capture of thumbnail.png into the video folder. An existing file is
        /// left alone, and the capture runs on a background task, so the file may not exist yet
        /// when this returns.
        /// </summary>
        internal static void SaveThumbnail(this TrackItem trackItem)
        {
            // This hash is taken from trackItem.FileName, while the other methods hash
            // DescriptionBase.FullPath; the thumbnail lands in the same folder only when the two
            // strings hash alike.
            var md5Path = FileExt.GetMD5HashString(trackItem.FileName, false, true);
            //暂定存放路径
            var newSaveDirPath = System.IO.Path.Combine(App.AppDataDir, "SubtitleRecords");
            if (!System.IO.Directory.Exists(newSaveDirPath))
            {
                System.IO.Directory.CreateDirectory(newSaveDirPath);
            }
            var objectDirPath = System.IO.Path.Combine(newSaveDirPath, md5Path);
            if (!System.IO.Directory.Exists(objectDirPath))
            {
                System.IO.Directory.CreateDirectory(objectDirPath);
            }

            var thumbnailPath = System.IO.Path.Combine(objectDirPath, "thumbnail.png");
            if (!System.IO.File.Exists(thumbnailPath))
            {
                // The capture second is clamped to 0 or 1: a quotient of 5 gives min(4, 1) = 1,
                // while a quotient of 0 gives min(-1, 1) = -1, which is raised to 0.
                long capturesecond = Math.Max(0, Math.Min(trackItem.Task.duration / 1000000 - 1, 1));

                //异步加载啊
                Task.Run(() =>
                {
                    //横向大小
                    int height = 300;
                    //比原始的视频还大，那么改变大小
                    height = Math.Min(height, trackItem.Task.in_reso_h);

                    // 截取封面
                    MediaLib.CapturePicture(trackItem.DescriptionBase.FileInfo.FullName, thumbnailPath, capturesecond, height);
                });
                
            }
        }





    }
}
