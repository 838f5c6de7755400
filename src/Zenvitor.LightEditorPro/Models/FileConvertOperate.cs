/*
 * Builds ffmpeg command lines for three jobs: format conversion, bitrate-driven video compression
 * and audio extraction. Each command runs through an FFmpegConvert held in a property, and a job
 * succeeds only when the run succeeds and the output file exists. Every video command built here
 * scales the input to fit the requested size and pads it with black. When EditeOperate.Instance
 * has a watermark image path, the command also overlays that image. Progress from the converter is
 * posted to the UI dispatcher and stored in FileProgress. Each start replaces the converter, and
 * StopOperate closes and clears it; a cleared converter also skips the second attempt made for mp4
 * and mov.
 */
using System;
using System.IO;
using System.Linq;
using Zenvitor.Media.Editing;
using System.Windows;
using Zenvitor.WPS;
using log4net;

namespace Zenvitor.LightEditorPro.Models
{
    /// <summary>
    /// Derives from MvvmLight's ViewModelBase. Starting another conversion replaces the converter
    /// an earlier one used, so StopOperate can reach only the latest.
    /// </summary>
    class FileConvertOperate:GalaSoft.MvvmLight.ViewModelBase
    {
        /// <summary>
        /// log4net logger for this type; only Info is used, to record ffmpeg failures and the start
        /// of retries.
        /// </summary>
        protected ILog log = LogManager.GetLogger(typeof(FileConvertOperate));
        /// <summary>
        /// Created anew by each Start method and set to null by StopOperate; the mp4 and mov
        /// retries check it for null before running the second command.
        /// </summary>
        public FFmpegConvert FFmpegConvert { get; set; }
        /// <summary>
        /// Reset to 0 at the start of every conversion, updated through ProgressCallBack and set to
        /// 100 by StopOperate.
        /// </summary>
        public OperateProgress FileProgress=new OperateProgress();

        /// <summary>
        /// Passed to StartConvert as the progress callback. It queues the assignment on the
        /// application's dispatcher with BeginInvoke, so FileProgress is changed on the UI thread
        /// and the caller does not wait for it.
        /// </summary>
        public void ProgressCallBack(int changeProgress)
        {
            System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                FileProgress.Progress = changeProgress;
            }));
        }

        /// <summary>
        /// Closes the running converter if there is one and drops the reference; progress is marked
        /// complete even when no converter was running.
        /// </summary>
        public void StopOperate()
        {
            if (FFmpegConvert != null)
            {
                FFmpegConvert.CloseConvert();
                FFmpegConvert = null;
            }
            FileProgress.Progress = 100;
        }

        /// <summary>
        /// Converts to the format named by the output file's extension, keeping the input's own
        /// video and audio bitrates. Dimensions come from outSize, and for mp4 and mov a failed
        /// veryfast run is retried with the ultrafast preset.
        /// </summary>
        public bool StartConvertOperate(ConvertTask convertTask, Size outSize, string outPath)
        {
            FileProgress.Progress = 0;
            string inPath = convertTask.in_file;
            double framerate = convertTask.in_framerate;
            string inExtension = Path.GetExtension(inPath).ToLower();
            // The input file's bitrates are reused unchanged as the output's.
            long outVideoBitrate = convertTask.in_vbitrate;
            long outAudioBitrate = convertTask.in_abitrate;
            // Width and height joined with a colon, e.g., 1280x720 gives "1280:720"; used as both
            // the scale target and the pad size.
            string imageSize = string.Format("{0}:{1}", outSize.Width, outSize.Height);
            string outFile = outPath;
            int width = (int)outSize.Width;
            int height = (int)outSize.Height;
            // Duration divided by one million with integer division, e.g., 95,400,000 gives 95; it
            // divides 100 to form the step passed to StartConvert.
            long TimeTotal = convertTask.duration / 1000 / 1000;
            // Lower-case extension without the dot, e.g., "Clip.MP4" gives "mp4"; it selects both
            // the bitrate options and the command, and no extension gives "" and the default case.
            string fileExtension = Path.GetExtension(outFile).ToLower().Replace(".", "").Trim();
            string videoParams = "";

            // Bitrate options depend on the input frame rate: at or below 1 they come from the
            // switch below, and above 1 only the video bitrate is set.
            if (framerate <= 1)
            {
                switch (fileExtension)
                {
                    // These containers get no -b:a option.
                    case "mpeg":
                    case "mts":
                    case "vob":
                    case "mxf":
                        videoParams = string.Format(" -b:v {0}", outVideoBitrate);
                        break;
                    case "wmv":
                    case "asf":
                        videoParams = string.Format(" -b:v {0}", outVideoBitrate);
                        break;
                    default:
                        // All other extensions also get the input's audio bitrate, e.g., " -b:v
                        // 2000000 -b:a 128000 ".
                        videoParams = string.Format(" -b:v {0} -b:a {1} ", outVideoBitrate, outAudioBitrate);
                        break;
                }
                // Adds -r only for a positive rate, so together with the branch above this happens
                // for rates in (0, 1]; e.g., 0.5 appends " -r 0.5 ".
                if (framerate > 0 && !videoParams.Contains("-r"))
                    videoParams += string.Format(" -r {0} ", framerate);
            }
            else
                videoParams = string.Format(" -b:v {0} ", outVideoBitrate);

            // For webm input the frame rate is forced with -r unless the branch above already
            // added it; a rate of 30 with bitrate 2000000 gives " -b:v 2000000  -r 30 ".
            if (inExtension == ".webm")
            {
                if (!videoParams.Contains("-r"))
                    videoParams += string.Format(" -r {0} ", framerate);
            }

            string waterMarkInput = "";
            string waterMarkFilter = "";
            // The watermark path and position come from the shared EditeOperate instance. The
            // image becomes a second ffmpeg input, and the overlay is appended after pad in the
            // filter chain at WaterRect's Left and Top, e.g., ",overlay=20:10".
            if (!String.IsNullOrEmpty(EditeOperate.Instance.WarterImagPath))
            {
                waterMarkInput = " -i \"" + EditeOperate.Instance.WarterImagPath + "\"";
                waterMarkFilter = string.Format(",overlay={0}:{1}", EditeOperate.Instance.WaterRect.Left, EditeOperate.Instance.WaterRect.Top);
            }
            // A fresh converter for each call; StopOperate acts on this instance.
            FFmpegConvert = new FFmpegConvert();
            FFmpegConvert.ConvertSource = "videoConvert";
            string convertCmdLine = "";
            string convertCmdLine1 = "";
            // Each case picks codecs and quality options for the output extension. The filter part
            // is the same in every case: scale to fit inside imageSize keeping the aspect ratio,
            // then pad to exactly imageSize with black, where the -1 offsets centre the picture.
            switch (fileExtension)
            {
                case "mpg":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg2video -qscale:v 4 -c:a libmp3lame -qscale:a 3 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "mpeg":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg2video -qscale:v 4 -c:a mp2 -qscale:a 3 -ar 44100 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "mp4":
                    // Only mp4 and mov get a second command, identical except for the ultrafast
                    // preset, for the retry below. Both end with -y so the retry can overwrite
                    // whatever the first attempt left at outFile. For webm input, -fflags +genpts
                    // makes ffmpeg generate presentation timestamps.
                    if (inExtension == ".webm")
                    {
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac -fflags +genpts " + videoParams + " -preset veryfast \"" + outFile + "\" -y";
                        convertCmdLine1 = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac -fflags +genpts " + videoParams + " -preset ultrafast \"" + outFile + "\" -y";
                    }
                    else
                    {
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset veryfast \"" + outFile + "\" -y";
                        convertCmdLine1 = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset ultrafast \"" + outFile + "\" -y";
                    }
                    break;
                case "avi":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a libmp3lame " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "mov":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset veryfast \"" + outFile + "\" -y";
                    convertCmdLine1 = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset ultrafast \"" + outFile + "\" -y";
                    break;
                case "wmv":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v wmv2 -qscale:v 4 -c:a wmav2 " + videoParams + " -qscale:a 3 \"" + outFile + "\"";
                    break;
                case "asf":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v msmpeg4v3 -qscale:v 4 -c:a wmav2 " + videoParams + " -qscale:a 3 \"" + outFile + "\"";
                    break;
                case "ts":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a ac3 " + videoParams + " \"" + outFile + "\"";
                    break;
                case "3gp":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg4 -c:a aac " + videoParams + " \"" + outFile + "\"";
                    break;
                case "mts":
                    if (inExtension == ".webm")
                    {
                        // For webm input to mts no codecs are named, so ffmpeg chooses its
                        // defaults for the container; timestamps are regenerated with -fflags
                        // +genpts.
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\"" + "  -fflags +genpts " + videoParams + " \"" + outFile + "\"";

                    }
                    else
                    {
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    }
                    break;
                case "mkv":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a aac " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "flv":
                    if (inExtension == ".webm")
                    {
                        // Same as the webm-to-mts case: no codecs named, timestamps regenerated.
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\"" + "  -fflags +genpts " + videoParams + " \"" + outFile + "\"";
                    }
                    else
                    {
                        convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -c:a libmp3lame -ar 44100 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    }
                    break;
                case "m4v":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -crf 23 -c:a aac " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "xvid":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg4 -q:v 12 -q:a 12 " + videoParams + " -preset ultrafast  \"" + outFile + "\"";
                    break;
                case "vob":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg2video -q:v 12 -q:a 12 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "ogv":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libtheora  -qscale:v 4 -c:a libvorbis -qscale:a 3 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "divx":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v mpeg4 -q:v 12 -c:a libmp3lame -q:a 12 " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                case "mxf":
                    // e.g., an input rate of 23.976 is raised to 25, while 50 stays 50.
                    framerate = framerate > 25 ? framerate : 25;//minimum frame rate requirement of this resolution
                    // The rate goes in through its own -r argument rather than videoParams, and
                    // audio is written as 16-bit PCM at 48000 Hz.
                    convertCmdLine = string.Format("-i \"{0}\"{1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v mpeg2video -qscale:v 4 -c:a pcm_s16le -qscale:a 3 {5} -r {6} -ar 48000 \"{7}\"", inPath, waterMarkInput, imageSize, imageSize, waterMarkFilter, videoParams, framerate, outFile);
                    break;
                case "swf":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v flv1 -qscale:v 4 -c:a libmp3lame -qscale:a 3 " + videoParams + " -ar 44100 \"" + outFile + "\"";
                    break;
                case "m2ts":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -qscale:v 4 -c:a ac3 -qscale:a 3 " + videoParams + " -ar 48000 \"" + outFile + "\"";
                    break;
                case "webm":
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\"" + "  -c:v libvpx -crf 10 " + " -b:v 1M" + " -c:a libvorbis " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
                default:
                    // Any other extension, including none, uses H.264 at CRF 18 and copies the
                    // audio stream unchanged.
                    convertCmdLine = "-i \"" + inPath + "\"" + waterMarkInput + " -filter_complex \"scale = " + imageSize + ":force_original_aspect_ratio = decrease,pad = " + imageSize + ":-1:-1:color = black" + waterMarkFilter + "\" -c:v libx264 -crf 18 -c:a copy " + videoParams + " -preset ultrafast \"" + outFile + "\"";
                    break;
            }
            bool res = false;
            // For mp4 and mov, more than StartConvert's result is checked. A malloc error in the
            // ffmpeg log, a missing output, or an output under 1000 bytes counts as failure and
            // triggers the ultrafast command.
            if (fileExtension == "mp4" || fileExtension == "mov")
            {
                // The step is 100 divided by the whole seconds, e.g., 95 seconds gives about 1.05.
                res = FFmpegConvert.StartConvert(convertCmdLine, 0, 100.0 / TimeTotal, ProgressCallBack);

                // The allocation error is checked first; when present, the run counts as failed
                // whatever StartConvert returned, and the file checks are skipped.
                if (FFmpegConvert.FFpegLog.Contains("[error]: malloc of size"))
                {
                    res = false;
                    log.Info("ffmpeg convert:[error]: malloc of size");
                }
                else
                {
                    if (File.Exists(outFile))
                    {
                        FileInfo f = new FileInfo(outFile);
                        // A file under 1000 bytes is treated as a failed conversion even if ffmpeg
                        // reported success.
                        if (f.Length < 1000)
                            res = false;
                    }
                    else
                        res = false;
                }
                // Skipped when StopOperate has cleared the converter; the retry's result replaces
                // res.
                if (!res && FFmpegConvert != null)
                {
                    log.Info("ffmpeg convert:step 2");
                    res = FFmpegConvert.StartConvert(convertCmdLine1, 0, 100.0 / TimeTotal, ProgressCallBack);
                }
            }
            else
            {
                res = FFmpegConvert.StartConvert(convertCmdLine, 0, 100.0 / TimeTotal, ProgressCallBack);
            }
            // True needs both a successful run and an existing output file; otherwise the
            // converter's whole ffmpeg log is written at Info level.
            if (res && File.Exists(outFile))
                return true;
            else
            {
                log.Info("ffmpeg convert:\n" + FFmpegConvert.FFpegLog);
                return false;
            }
        }

        /// <summary>
        /// Compression variant: the video bitrate comes from outBitrate rather than the input, and
        /// every command here passes the frame rate with -r. Only mp4, avi, mov, mkv, flv, m4v,
        /// 3gp, wmv, mpeg and mpg get a command; for any other extension the command stays empty
        /// and is passed to StartConvert as is.
        /// </summary>
        public bool StartConvertOperate(ConvertTask convertTask, Size outSize, string outPath, long outBitrate)
        {
            FileProgress.Progress = 0;
            string inputFile = convertTask.in_file;
            // Rounded to three decimals for the -r option, e.g., 29.97002997 becomes 29.97.
            double framerate = Math.Round(convertTask.in_framerate, 3);
            string imageSize = string.Format("{0}:{1}", outSize.Width, outSize.Height);
            string outFile = outPath;
            long TimeTotal = convertTask.duration / 1000 / 1000;
            long audiobitrate = convertTask.in_abitrate;
            string fileExtension = Path.GetExtension(outFile).ToLower().Replace(".", "").Trim();
            // Converted for the k suffix, e.g., 2,500,000 becomes 2500 and the command gets "-b:v
            // 2500k"; integer division drops the remainder, so 999 becomes 0.
            outBitrate = outBitrate / 1000;
            string audioParams = "";
            double tempFrame = convertTask.in_framerate;
            // An audio bitrate is set only when the unrounded input rate is at or below 1 and the
            // extension is not one of the six listed; a rate above 1 leaves audioParams empty.
            // Only the mp4, avi, mov, mkv, flv and m4v commands include audioParams.
            if (tempFrame <= 1)
            {
                switch (fileExtension)
                {
                    case "wmv":
                    case "mpeg":
                    case "asf":
                        break;
                    case "mts":
                    case "vob":
                    case "mxf":
                        audioParams = "";
                        break;
                    default:
                        audioParams = string.Format(" -b:a {0} ", audiobitrate);
                        break;
                }
            }

            string waterMarkInput = "";
            string waterMarkFilter = "";
            if (!String.IsNullOrEmpty(EditeOperate.Instance.WarterImagPath))
            {
                waterMarkInput = " -i \"" + EditeOperate.Instance.WarterImagPath + "\"";
                waterMarkFilter = string.Format(",overlay={0}:{1}", EditeOperate.Instance.WaterRect.Left, EditeOperate.Instance.WaterRect.Top);
            }
            FFmpegConvert = new FFmpegConvert();
            FFmpegConvert.ConvertSource = "videoCompress";
            string convertCmdLine = "";
            string convertCmdLine1 = "";

            // Ensures an ffmpeg folder exists under App.TempDir before any command is built;
            // pass2logfile is a path inside it.
            string outputFolder = Path.Combine(App.TempDir, "ffmpeg");
            if (!Directory.Exists(outputFolder))
                Directory.CreateDirectory(outputFolder);

            string pass2logfile = Path.Combine(outputFolder, "ffmpeg2pass");

            switch (fileExtension)
            {
                case "mp4":
                    convertCmdLine = string.Format("-i \"{0}\" {1}  -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset veryfast \"{8}\" -y", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    convertCmdLine1 = string.Format("-i \"{0}\" {1}  -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\" -y", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "avi":
                    convertCmdLine = string.Format("-i \"{0}\" {1}  -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a libmp3lame -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\"", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "mov":
                    convertCmdLine = string.Format("-i \"{0}\" {1}  -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset veryfast \"{8}\" -y", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    convertCmdLine1 = string.Format("-i \"{0}\" {1}  -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\" -y", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "mkv":
                    convertCmdLine = string.Format("-i \"{0}\" {1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\"", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "flv":
                    convertCmdLine = string.Format("-i \"{0}\" {1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -ar 44100 -c:a libmp3lame -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\"", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "m4v":
                    convertCmdLine = string.Format("-i \"{0}\" {1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v libx264 -c:a aac -b:v {5}k -r {6} {7} -preset ultrafast \"{8}\"", inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, audioParams, outFile);
                    break;
                case "3gp":
                    // 3gp, wmv, mpeg and mpg take no audioParams, so no -b:a is passed for them.
                    convertCmdLine = string.Format("-i \"{0}\"{1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\"  -c:v mpeg4 -c:a aac  -b:v {5}k -r {6} \"{7}\"",
                        inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, outFile);
                    break;
                case "wmv":
                    convertCmdLine = string.Format("-i \"{0}\"{1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v wmv2 -b:v {5}k -r {6} -c:a wmav2 -preset ultrafast \"{7}\""
                        , inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, outFile);
                    break;
                case "mpeg":
                    convertCmdLine = string.Format("-i \"{0}\"{1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v mpeg2video -b:v {5}k -r {6} -c:a mp2 -ar 44100 -preset ultrafast \"{7}\"",
inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, outFile);
                    break;
                case "mpg":
                    convertCmdLine = string.Format("-i \"{0}\"{1} -filter_complex \"scale = {2}:force_original_aspect_ratio = decrease,pad = {3}:-1:-1:color = black{4}\" -c:v mpeg2video -b:v {5}k -r {6} -c:a ac3 -ar 44100 -preset ultrafast \"{7}\"",
inputFile, waterMarkInput, imageSize, imageSize, waterMarkFilter, outBitrate, framerate, outFile); break;
            }

            bool res = false;
            // Same failure checks and ultrafast retry as in the other overload.
            if (fileExtension == "mp4" || fileExtension == "mov")
            {
                res = FFmpegConvert.StartConvert(convertCmdLine, 0, 100.0 / TimeTotal, ProgressCallBack);

                if (FFmpegConvert.FFpegLog.Contains("[error]: malloc of size"))
                {
                    res = false;
                    log.Info("ffmpeg convert:[error]: malloc of size");
                }
                else
                {
                    if (File.Exists(outFile))
                    {
                        FileInfo f = new FileInfo(outFile);
                        if (f.Length < 1000)
                            res = false;
                    }
                    else
                        res = false;
                }
                if (!res && FFmpegConvert != null)
                {
                    log.Info("ffmpeg convert:step 2");
                    res = FFmpegConvert.StartConvert(convertCmdLine1, 0, 100.0 / TimeTotal, ProgressCallBack);
                }
            }
            else
            {
                // With two commands, they run one after another, and each drives half the progress
                // range: the first from 0, the second from 50. A failed first run returns false at
                // once. Otherwise success rests on the first run's result and on the output file
                // existing.
                if (convertCmdLine1 != "" && convertCmdLine != "")
                {
                    res = FFmpegConvert.StartConvert(convertCmdLine, 0, 50.0 / TimeTotal, ProgressCallBack);
                    if (!res)
                        return false;
                    if (FFmpegConvert != null)
                    {
                        FFmpegConvert.StartConvert(convertCmdLine1, 50, 50.0 / TimeTotal, ProgressCallBack);
                    }


                }
                else
                {
                    // With a single command, a failed run returns false without writing the ffmpeg
                    // log.
                    res = FFmpegConvert.StartConvert(convertCmdLine, 0, 100.0 / TimeTotal, ProgressCallBack);
                    var f = new FileInfo(outFile);
                    if (!res)
                    {
                        return false;
                    }
                }
            }
            if (res && File.Exists(outFile))
                return true;
            else
            {
                log.Info("ffmpeg convert:\n" + FFmpegConvert.FFpegLog);
                return false;
            }
        }

        /// <summary>
        /// Extracts audio to the format implied by outPath's extension. outBitrate is given the k
        /// suffix, e.g., 192 gives "-b:a 192k"; -vn before -i drops the input's video.
        /// </summary>
        public bool StartAudioConvertOperate(ConvertTask convertTask, long outBitrate, string outPath)
        {
            FileProgress.Progress = 0;
            string inputFile = convertTask.in_file;
            long bitrate = outBitrate;
            string outFile = outPath;
            long TimeTotal = convertTask.duration / 1000 / 1000;
            FFmpegConvert = new FFmpegConvert();
            FFmpegConvert.ConvertSource = "audioExtract";

            string audioType = Path.GetExtension(outFile).ToLower().Replace(".", "").Trim();
            string convertCmdLine = "";
            // Maps extensions to ffmpeg encoder names; any unlisted extension is passed as the
            // encoder name as is, e.g., mp3 gives "-codec:a mp3".
            switch (audioType)
            {
                case "wma":
                    audioType = "wmav2";
                    break;
                case "m4r":
                case "m4a":
                    audioType = "aac";
                    // m4a and m4r build their command here and force the mp4 container with -f mp4
                    // whatever the extension.
                    convertCmdLine = string.Format("-vn -i \"{0}\" -f mp4 -codec:a {1} -b:a {2}k \"{3}\"", inputFile, audioType, outBitrate, outFile);
                    break;
                case "ogg":
                    audioType = "vorbis";
                    break;
                case "aiff":
                    audioType = "pcm_s16be";
                    break;
                case "ra":
                    audioType = "ac3";
                    break;
            }
            // Any remaining format gets an explicit encoder. aiff was renamed to pcm_s16be above,
            // so it takes this line too. Only wav reaches the branch without -codec:a, where
            // ffmpeg picks the encoder from the extension.
            if (convertCmdLine == "" && audioType != "wav" && audioType != "aiff")
                convertCmdLine = string.Format("-vn -i \"{0}\" -codec:a {1} -b:a {2}k \"{3}\"", inputFile, audioType, outBitrate, outFile);
            else if (audioType == "wav" || audioType == "aiff")
                convertCmdLine = string.Format("-vn -i \"{0}\"  -b:a {1}k \"{2}\"", inputFile, outBitrate, outFile);
            // Success needs both a successful run and an existing output; otherwise the ffmpeg log
            // is written at Info level.
            if (FFmpegConvert.StartConvert(convertCmdLine, 0, 100.0 / TimeTotal, ProgressCallBack) && File.Exists(outFile))
                return true;
            else
            {
                log.Info("ffmpeg convert:\n" + FFmpegConvert.FFpegLog);
                return false;
            }
        }

    }
}
