/*
 * Turns a timeline clip's speech into timed subtitles through a cloud speech-recognition service,
 * and first checks the signed-in account's points. AutoToText checks the clip length and the
 * allowance from AudioTextConvertlimit. It then uses a pool thread to have AudioHelper extract the
 * audio with ffmpeg into a cached mp3, and passes that file to the recognition service. The
 * service callbacks update the shared progress holder and, on success, build subtitles through
 * AddConverterTextItem and SubtitleManage. Cancel flags, the ffmpeg process and the current
 * service are static, so CancelAutoToText reaches whichever stage of the current run is active.
 * Progress covers 0–20 during extraction, up to 95 during recognition, and the last 5 while
 * subtitles are built.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using log4net;
using Zenvitor.CommUtilities.Services.Http;
using System.Threading.Tasks;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Microsoft.VisualBasic;
using RecCloud.CustomControl;
using RecCloud.CustomControl.BaseDialogs;
using RecCloud.CustomControl.Dialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class VideoTextHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(VideoTextHelper));
        /// <summary>
        /// Allowance in seconds from the last AudioTextConvertlimit call, equal to points times 60;
        /// shared by every caller.
        /// </summary>
        private static long audioToTextConvertlimitTimes = 0;
        /// <summary>
        /// Set by CancelAutoToText and read by the worker, the progress callback and the result
        /// handling; AutoToText clears it just before the worker starts, so an earlier cancel does
        /// not carry into the next run.
        /// </summary>
        private static bool isCancel = false;
        /// <summary>
        /// Reset at the start of each AutoToText run and set to true only when the user picks Retry
        /// in the failure dialog; AutoToText itself never retries, the value is left for the
        /// caller.
        /// </summary>
        public static bool IsRetry { set; get; } = false;

        /// <summary>
        /// Replaced on each AutoToText run so CancelAutoToText cancels the conversion in progress;
        /// it is null before the first run, hence the null-conditional call.
        /// </summary>
        private static SpeechRecognitionService speechRecognitionService;




        /// <summary>
        /// 取消视频转文本，取消的视频云端转换
        /// </summary>
        public static void CancelAutoToText(){
            // The flag makes AutoToText return null without a failure dialog, and the two calls
            // stop the ffmpeg extraction and the cloud job, whichever is running.
            isCancel = true;
            AudioHelper.Cancel();
            speechRecognitionService?.Cancel();
        }

        // A caller that shows no progress gets a holder that nothing displays.
        public static Task<List<SubtitleInfo>> AutoToText(TrackItem videoItem, string convertToLanguage) => AutoToText(videoItem, convertToLanguage, new OperateProgress());

        /// <summary>
        /// 自动转文本
        /// </summary>
        /// <param name="videoItem">当前视频资源</param>
        /// <param name="convertToLanguage">转换到得字幕语言类型</param>
        /// <param name="convertProgress">转换进度</param>  
        public static async Task<List<SubtitleInfo>> AutoToText(TrackItem videoItem, string convertToLanguage,OperateProgress convertProgress, bool showTip=true)
        {
            // Cleared before any early return, so a Retry choice from a previous run is never seen
            // after this call.
            IsRetry = false;
            if (videoItem == null)
            {
                return null;
            }

            // Clip_duration is divided by 1,000,000 to get seconds, and clips over 10,800 s (3
            // hours) are refused. For example, 12,000,000,000 gives 12,000 s and shows the
            // durationOut message filled with 3.
            double fileDuration = videoItem.InnerClipTime.Clip_duration *1.0 /1000/1000;
            if (fileDuration> 3 * 60 * 60)
            {
                MessageDialogHelper.ShowInfo(String.Format(Localization.Localization.Get("durationOut"), 3));
                return null;
            }


            // 登录判断  检测是否还剩余点数
            double allowedSeconds = await AudioTextConvertlimit(fileDuration ,showTip);
            // The limit check returns either the full clip length or 0, so any positive value
            // means the whole clip fits the allowance.
            if (allowedSeconds <= 0)
            {
                return null;
            }


            #region 处理视频
            convertProgress.IsOperating = true;
            List<SubtitleInfo> subtitles = null;


            string language = convertToLanguage;
            string apitoken = Passport.Instance.ApiToken;
            List<SentenfceInfo> sentenfceInfos;


            // 字幕信息
            isCancel = false;
            // These locals are written by the worker and by the service callbacks and read after
            // the await to choose the dialog; showTry false hides the Retry button.
            bool isCompleted = false;
            bool isSuccess = false;
            string failReason = "";
            bool showTry = true;
            string tipTitle = Localization.Localization.Get("convert");

            speechRecognitionService = new SpeechRecognitionService();
            // The lambda awaits nothing, so its whole body, including the blocking .Result below,
            // runs on a pool thread, and the outer task completes only when that body returns.
            await Task.Factory.StartNew(async () =>
            {
                #region 转换

                convertProgress.Progress = 0;
                // Maps the extraction percent onto the first 20 points of the bar, e.g. 50% gives
                // (int)(20*50/100) = 10; it goes through the dispatcher because the ffmpeg stderr
                // handler calls it off the UI thread.
                Action<int> OutputProgress = (progress) =>
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        convertProgress.Progress = (int)(20 * progress * 1.0 / 100);
                    });
                };
                // Must be assigned before every extraction because AudioHelper.Cancel clears
                // ProgressChange.
                AudioHelper.ProgressChange = OutputProgress;
                var path = AudioHelper.OutputAudio(videoItem);
                convertProgress.Progress = 20;
                // A cancel during extraction blanks the path, which skips the recognition step
                // below.
                if (isCancel)
                {
                    path = "";
                }

                if (!string.IsNullOrEmpty(path) && File.Exists(path) && !isCancel)
                {
                    // Runs when the service reports a final status; on the UI thread it either
                    // maps the status to a localized failure reason or builds the subtitle list.
                    Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, SpeechRecognitionResultArgs> OnCompleted = async (speechRecognitionArgsSender, speechRecognitionArgs) =>
                    {
                        isCompleted = true;
                        string message = speechRecognitionArgs.Message;
                        RecCloudResultStatue statue = speechRecognitionArgs.ResultStatue;
                        List<Zenvitor.CommUtilities.Services.RecCloud.ResultDetail> result = speechRecognitionArgs.ResultDetiels;

                        log.Info(message);
                        await Application.Current.SafeInvoke(async () =>
                        {
                            convertProgress.Progress = 95;
                            
                            // Retry is turned off only for the file-too-large status and for an
                            // empty success result; the other failures offer Retry.
                            if (statue == RecCloudResultStatue.注册用户点数不足)
                            {
                                isSuccess = false;
                                failReason = Localization.Localization.Get("ConvertFail5");
                            }
                            else if (statue == RecCloudResultStatue.文件过大)
                            {
                                isSuccess = false;
                                showTry = false;
                                failReason = Localization.Localization.Get("ConvertFail4");
                            }
                            else if (statue == RecCloudResultStatue.文件格式不支持)
                            {
                                isSuccess = false;
                                failReason = Localization.Localization.Get("ConvertFail3");
                            }
                            else if (statue == RecCloudResultStatue.转换失败)
                            {
                                isSuccess = false;
                                failReason = Localization.Localization.Get("ConvertFail2");
                            }
                            else if (statue == RecCloudResultStatue.转换成功)
                            {
                                // 检查返回结果
                                if (result == null || result.Count == 0)
                                {
                                    // A success status with no segments shows the same message as
                                    // an oversized file, without Retry.
                                    isSuccess = false;
                                    failReason = Localization.Localization.Get("ConvertFail4");
                                    showTry = false;
                                    return;
                                }

                                isSuccess = true;
                                subtitles = new List<SubtitleInfo>();
                                // result is non-empty here, so AddConverterTextItem returns a list
                                // with one sentence per segment.
                                sentenfceInfos = AddConverterTextItem(result, language);
                                // For the language codes ca and tw, the recognized text is
                                // converted to Traditional Chinese.
                                if (language == "ca" || language == "tw")
                                {
                                    sentenfceInfos = ConvertTextItemToTraditional(sentenfceInfos);
                                }
                                // Spreads the last 5 points over the sentences. With 4 sentences
                                // the proportion is 1.25, and progress goes 96, 98, 99, 100;
                                // Convert.ToInt32 rounds 97.5 to the even 98.
                                double proportion = Math.Round(5 * 1.0 / sentenfceInfos.Count, 2);
                                double progress = 95;
                                int index = 1;
                                foreach (SentenfceInfo sentenfaceInfo in sentenfceInfos)
                                {
                                    // Blank sentences are dropped without advancing index, so the
                                    // bar may stop below 100.
                                    if (string.IsNullOrWhiteSpace(sentenfaceInfo.Text))
                                    {
                                        continue;
                                    }

                                    SubtitleInfo subtitle = new SubtitleInfo(sentenfaceInfo.BeginTime, sentenfaceInfo.EndTime, sentenfaceInfo.Text);
                                    subtitles.Add(subtitle);
                                    convertProgress.Progress = Convert.ToInt32(progress + proportion * index);
                                    index++;
                                }
                            }
                        });
                    };


                    // isCancel is checked only when a progress report arrives, and only then is a
                    // cancel sent to the service from here.
                    Action<IService<SpeechRecognitionRequestArgs, SpeechRecognitionResultArgs>, int> OnProgress = (service, progress) =>
                    {
                        // 取消转写应向后端发送取消请求
                        if (isCancel)
                        {
                            speechRecognitionService.Cancel();
                        }
                        Application.Current.SafeInvoke(() =>
                        {
                            // Scales recognition percent by 0.95, caps it at 95 and never moves
                            // the bar backwards. For example, a report of 10 gives 9, and the max
                            // with the current 20 keeps the bar at 20.
                            double progressP = progress * 0.95;
                            int uiProgress = (int)progressP;
                            uiProgress = Math.Min(uiProgress, 95);
                            uiProgress = Math.Max(uiProgress, convertProgress.Progress);

                            convertProgress.Progress = uiProgress;
                        });

                    };
                    speechRecognitionService.CompletedCallback = OnCompleted;
                    speechRecognitionService.ProgressCallback = OnProgress;
                    SpeechRecognitionRequestArgs args = new SpeechRecognitionRequestArgs(path, language);

                    // Blocks this pool thread until DoConvertAsync ends; the returned value is not
                    // read, since the outcome arrives through OnCompleted.
                    var convertResult = speechRecognitionService.DoConvertAsync(args, apitoken).Result;
                }
                #endregion

            });
            #endregion


            #region 处理转换结果
            // A cancelled run returns null silently, with no failure dialog and no point refresh.
            if (isCancel)
            {
                return null;
            }
            if (!isSuccess && !isCancel)
            {
                // An empty reason means no status branch set one, e.g. when extraction produced no
                // file, so the generic conversion failure text is used.
                if (failReason == "")
                {
                    failReason = Localization.Localization.Get("ConvertFail2");
                }

                //转换失败处理
                if (showTry)
                {
                    // DialogResult.Yes from the Cancel/Retry dialog is taken as the Retry choice.
                    var result = RecCloud.CustomControl.Dialogs.ConvertFailDialog.ShowDialog(failReason, LangEx.Get("Cancel"), LangEx.Get("Retry"),false);

                    if (result == DialogResult.Yes)
                    {
                        IsRetry = true;
                    }
                }
                else
                {
                    RecCloud.CustomControl.Dialogs.ConvertFailDialog.ShowDialog(failReason, "", LangEx.Get("OK"),false);
                }

            }
            else if (isSuccess)
            {
                // 成功后刷新账户点数，因为服务器端转换
                ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint();
            }



            // Null on failure or cancel; on success the list may be empty if every sentence was
            // blank.
            return subtitles;
            #endregion
        }

        /// <summary>
        /// 音视频转文字点数限制
        /// </summary>
        /// <param name="seconds"></param>
        /// <returns></returns>
        public static async Task<double> AudioTextConvertlimit(double seconds,bool showTip=true)
        {
            //记录准许转换的时间
            double allowedSeconds = seconds;

            // 判断是否登录
            if (!VipInfo.IsLogin)
            {
                // IsLogin is checked again after the login window, so the user can sign in here
                // and continue; otherwise the method returns 0.
                Passport.Instance.ShowLoginWindow();
            }

            //立即获取最近的点数信息
            if (VipInfo.IsLogin)
            {
                // Refreshes account data so the point figures below are current.
                await VipInfo.RefreshActiveInfo();
            }
            else
            {
                return 0;
            }


            if (VipInfo.IsLogin)
            {
                #region 登录情况点数计算获取
                int reccloudPoints = 0;
                // Missing account or points data counts as 0 points, which leads to the purchase
                // prompt.
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null)
                {
                    // 计算视频转文本的可转换时间
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                    audioToTextConvertlimitTimes = Convert.ToInt64(VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Total - VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Used);
                }
                else
                {
                    reccloudPoints = 0;
                }
                // Each point allows 60 seconds, so 30 points allow 1,800 s.
                audioToTextConvertlimitTimes = reccloudPoints * 60;
                log.Info(string.Format("ConvertlimitTimes_point:{0}", reccloudPoints));

                if (seconds > audioToTextConvertlimitTimes)
                {
                    allowedSeconds = audioToTextConvertlimitTimes;

                }

                // A clip longer than the allowance is refused rather than trimmed. For example, a
                // 2,000 s clip with 1,800 s allowed shows the purchase prompt and returns 0.
                if (audioToTextConvertlimitTimes <= 0|| allowedSeconds<seconds)
                {

                    bool isBuy = MessageDialogHelper.ShowCancel("", Localization.Localization.Get("PointsLackTip") + "\n" + string.Format(Localization.Localization.Get("RemainingPoints"), reccloudPoints), Localization.Localization.Get("Buy"),
                        () => VipInfo.DoPurchase("AI"));

                    //购买会员弹窗
                    if (isBuy)
                    {
                        // Even after a purchase the method returns 0, so the conversion has to be
                        // started again.
                        await VipInfo.RefreshActiveInfo();
                    }
                    return 0;

                }
                else
                {
                    if (showTip)
                    {
                    }
                    // Reached only when allowedSeconds still equals seconds.
                    return allowedSeconds;
                }
                #endregion

            }
            else
            {
                //提示用户转换限制 
                bool gotoVip = await VipInfo.ShowActiveLimited(Localization.Localization.Get("PleaseOpenVipToOutput"));

                if (!gotoVip)
                {

                }
            }
            return 0;
        }
        /// <summary>
        /// 初始化服务配置
        /// </summary>
        public static void InitServiceConfig()
        {
            // Passes the product id, name and region flag to the cloud service configuration, with
            // a callback that logs its two strings joined by a colon.
            AppInfo appInfo = new AppInfo();
            appInfo.AppId = App.ProductInfo.Id.ToString();
            appInfo.AppName = App.ProductInfo.Name.ToString();
            RecCloudServiceConfig.InitConfig(App.IsChineseRegion, appInfo, (arg1, arg2) => log.Info(arg1 + " : " + arg2));
        }

        /// <summary>
        /// Flattens the service segments into sentences through SubtitleManage; it returns null for
        /// a null or empty list.
        /// </summary>
        private static List<SentenfceInfo> AddConverterTextItem(List<ResultDetail> taskInfo, string language)
        {
            if (taskInfo != null && taskInfo.Count > 0)
            {
                List<SentenfceInfo> sentenfceInfos = new List<SentenfceInfo>();
                foreach (ResultDetail detiel in taskInfo)
                {
                    List<SentenfceInfo> sentenfaceInfo = SubtitleManage(detiel, language);
                    sentenfceInfos.AddRange(sentenfaceInfo);

                }
                return sentenfceInfos;
            }
            return null;

        }
        /// <summary>
        /// 字幕处理策略
        /// </summary>
        /// <param name="detiel"></param>
        /// <param name="language"></param>
        /// <returns></returns>
        public static List<SentenfceInfo> SubtitleManage(Zenvitor.CommUtilities.Services.RecCloud.ResultDetail detiel, string language)
        {
            // Each segment becomes exactly one sentence with trimmed text, and text must not be
            // null because Trim is called on it. An end before the start is raised to the start,
            // so start 5000 and end 4000 give 5000 to 5000.
            long beginTime = detiel.start;
            long endTime = detiel.end;
            string text = detiel.text;
            SentenfceInfo sentenface = new SentenfceInfo();
            sentenface.Text = text.Trim();
            sentenface.BeginTime = beginTime;
            sentenface.EndTime = beginTime < endTime ? endTime : beginTime;

            //构建集合
            List<SentenfceInfo> sentences;
            sentences = new List<SentenfceInfo>() { sentenface };
            return sentences;
        }

        //控制语句长度（可能后续好用）
        public static List<SentenfceInfo> SubtitleManage2(Zenvitor.CommUtilities.Services.RecCloud.ResultDetail detiel, string language)
        {
            //字幕数据的拆分

            string[] chinaSrcArr = { "cn", "tw", "ca", "ja", "ko" };
            int strMaxLen = chinaSrcArr.Contains(language) ? 30 : 60;

            List<string> srcs = new List<string>();
            srcs.Add(detiel.text);

            List<SentenfceInfo> sentences = new List<SentenfceInfo>();
            long beginTime = detiel.start;
            long endTime = detiel.end;
            // Time is shared by character count: the span divided by the text length, so 1000 to
            // 4000 with 30 characters gives 100 per character.
            long alltime = endTime - beginTime;
            List<int> lens = srcs.Select(o => o.Length).ToList();

            int totalCount = detiel.text.Length;
            double perLen = alltime * 1.0 / totalCount;
            SentenfceInfo sentenface = null;
            foreach (string src in srcs)
            {
                sentenface = new SentenfceInfo();
                sentenface.Text = src.Trim();
                sentenface.BeginTime = beginTime;
                // Each piece ends at its length times perLen after its start, clamped to the
                // segment end.
                beginTime = beginTime + (long)(src.Length * perLen);
                sentenface.EndTime = beginTime > endTime ? endTime : beginTime;
                sentences.Add(sentenface);
            }

            return sentences;
        }

        private static List<SentenfceInfo> ConvertTextItemToTraditional(List<SentenfceInfo> sentenfceInfos)
        {
            // Converts in place with the VB StrConv Traditional Chinese mode and returns the same
            // list instance.
            sentenfceInfos.ForEach(sentenfceInfo =>
            {

                sentenfceInfo.Text = Strings.StrConv(sentenfceInfo.Text, VbStrConv.TraditionalChinese, 0);
            });
            return sentenfceInfos;
        }



        /// <summary>
        /// Joins the two strings with one space; a null argument becomes empty text, so null and
        /// "b" give " b".
        /// </summary>
        public static string ConbineTwoString(string str1, string str2)
        {
            return str1 + " " + str2;
        }


    }

    /// <summary>
    /// Extracts a clip's audio with the bundled ffmpeg.exe and reports progress; its flag, process,
    /// callback and duration are all static and shared across calls.
    /// </summary>
    public class AudioHelper
    {
        /// <summary>
        /// Receives percent values 0–100 from the stderr handler, not on the UI thread; Cancel sets
        /// it to null.
        /// </summary>
        public static Action<int> ProgressChange;
        /// <summary>
        /// The running ffmpeg process, kept so Cancel can kill it.
        /// </summary>
        private static Process audioProcess;
        static bool isCancel = false;

        /// <summary>
        /// 当前检测文件时长长度
        /// </summary>
        static double fileDuration;
        public static void Cancel()
        {
            isCancel = true;
            ProgressChange = null;
            if (audioProcess != null && !audioProcess.HasExited)
            {
                audioProcess.Kill();
                audioProcess = null;
            }
        }

        /// <summary>
        /// Returns the path of an mp3 holding the clip's audio, or empty text when the temp folder
        /// cannot be created, ffmpeg fails or the run is cancelled.
        /// </summary>
        public static string OutputAudio(TrackItem videoItem)
        {
            // 检查Audio路径是否存在
            if (!Directory.Exists(System.IO.Path.Combine(App.TempDir, "Audio")))
            {
                try
                {
                    Directory.CreateDirectory(System.IO.Path.Combine(App.TempDir, "Audio"));
                }
                catch (Exception e)
                {
                    return "";
                }
            }
            // fileDuration is the 100% reference for the stderr parser, and isCancel is reset so a
            // previous cancel does not fail this run.
            fileDuration = videoItem.DescriptionBase.DurationValue.TotalSeconds;
            isCancel = false;
            var videoPath = videoItem.FileName;
            string tempGuid = videoItem.DescriptionBase.FileInfo.GetMD5HashStringSimple();
            // 音频目标文件名
            var baseFileName = Path.GetFileNameWithoutExtension(videoPath) + tempGuid;
            var sFFmpegPath = Path.Combine(System.Windows.Forms.Application.StartupPath, "ffmpeg.exe");
            var wavOutPath = Path.Combine(App.TempDir, "Audio", baseFileName + ".mp3");
            string Args;
            // A cached file over 1,024 bytes is reused without running ffmpeg; a smaller one is
            // overwritten by a new extraction.
            if (File.Exists(wavOutPath))
            {
                FileInfo cachedFile = new FileInfo(wavOutPath);
                if(cachedFile.Length>1024)
                {
                    return wavOutPath;
                }
            }
            
            // The first attempt copies the audio stream unchanged (-c:a copy), drops video (-vn)
            // and overwrites (-y); if it yields no usable file, the code falls through to
            // re-encoding.
            Args = "-i \"" + videoPath + "\" -vn -c:a copy  \"" + wavOutPath + "\" -y";
            if (ExecuteFFmpeg(sFFmpegPath, Args, wavOutPath))
            {
                return wavOutPath;
            }
            else if (isCancel)
            {
                return "";
            }
            else
            {
                wavOutPath = Path.Combine(App.TempDir, "Audio", baseFileName + ".mp3");
                // The second attempt re-encodes with the mp3 encoder to the same path.
                Args = "-i \"" + videoPath + "\" -vn -acodec mp3  \"" + wavOutPath + "\" -y";
                if (ExecuteFFmpeg(sFFmpegPath, Args, wavOutPath))
                {
                    return wavOutPath;
                }
                else
                {
                    return "";
                }

            }




        }

        /// <summary>
        /// Runs ffmpeg hidden and waits for it. It succeeds only if the output exists, is over
        /// 1,024 bytes and no cancel occurred; otherwise the output is deleted so it cannot be
        /// reused as cache. Any exception returns false.
        /// </summary>
        public static bool ExecuteFFmpeg(string ffmPath, string arg, string outputPath)
        {
            try
            {
                ProcessStartInfo start = new ProcessStartInfo(ffmPath, arg)
                {
                    CreateNoWindow = true,
                    UseShellExecute = false, // 关键是不是使用ShellExecute启动   
                };
                audioProcess = new Process { StartInfo = start };
                audioProcess.StartInfo.UseShellExecute = false;
                audioProcess.StartInfo.CreateNoWindow = true;
                // stderr must be redirected so BeginErrorReadLine can deliver ffmpeg's status
                // lines to the progress handler.
                audioProcess.StartInfo.RedirectStandardError = true;

                audioProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                // The handler is attached before reading begins, so no early status line is
                // missed.
                setProcess(audioProcess);

                audioProcess.Start();
                audioProcess.BeginErrorReadLine();
                audioProcess.WaitForExit();
                if (File.Exists(outputPath))
                {
                    FileInfo fileInfo = new FileInfo(outputPath);
                    if (fileInfo.Length > 1024 && !isCancel)
                    {
                        return true;
                    }
                    else
                    {
                        File.Delete(outputPath);
                        return false;
                    }




                }
                else
                {
                    return false;
                }


            }
            catch (Exception e)
            {
                return false;
            }
        }

        private static void setProcess(Process process)
        {
            if (process != null)
            {
                //记录临时音频比例
                process.ErrorDataReceived += delegate (object sender, DataReceivedEventArgs e)
                {
                    try
                    {
                        if (e.Data == null)
                        {
                            return;
                        }
                        string msg = e.Data.Trim();
                        bool isWildCardRunOut = false;
                        // Only ffmpeg status lines starting with size= are parsed; they carry
                        // time= followed by bitrate=.
                        if (msg.StartsWith("size="))
                        {
                            isWildCardRunOut = true;
                        }

                        if (isWildCardRunOut)
                        {

                            int timeIndex = msg.IndexOf("time=");
                            int bitrateIndex = msg.IndexOf("bitrate=");

                            // Takes the text between time= and bitrate=. For "size= 1024kB
                            // time=00:01:30.00 bitrate= 93.2kbits/s" this is "00:01:30.00 ", which
                            // parses to 90 s; with fileDuration 360 the percent is 25, capped at
                            // 100.
                            string time = msg.Substring(timeIndex + 5, bitrateIndex - timeIndex - 5);
                            //超过1小时处理
                            TimeSpan m = TimeSpan.Parse(time.Trim());
                            //可能5%，15%精度影响不大
                            int percent = (int)((m.TotalSeconds) / fileDuration * 100);
                            percent = percent > 100 ? 100 : percent;

                            ProgressChange?.Invoke(percent);
                        }
                    }
                    catch (Exception ex)
                    {

                    }
                };
            }
        }


    }

    /// <summary>
    /// One recognized sentence; the shown code sets only Text, BeginTime and EndTime, copied from
    /// the service's segment start and end values.
    /// </summary>
    public class SentenfceInfo
    {
        /// <summary>
        /// 情绪值
        /// </summary>
        public double EmotionValue { get; set; }
        /// <summary>
        /// 角色频道
        /// </summary>
        public int ChannelId { get; set; }
        public string Text { get; set; }
        public long BeginTime { get; set; }
        public long EndTime { get; set; }
        /// <summary>
        /// 语速
        /// </summary>
        public int SpeechRate { get; set; }
    }




}
