/*
 * Prepares a ConvertTask for the native media library. MediaEditor records which output streams
 * are wanted, and Init_Source then describes an input named "custom" whose format copies the
 * task's own output settings. The static helpers write script text into a fixed folder under the
 * user's temp directory. SaveAvs then points the task's input at that file, and ReverseMedia hands
 * the file to the library's ffmpeg entry point for encoding. The constructor must have stored a
 * task before Init_Source is called; otherwise the task access fails and Init_Source returns -1.
 */
using System;
using System.IO;
using System.Text;

namespace Zenvitor.Media.Editing
{
    public class MediaEditor
    {
        private long _duration;
        public ConvertTask Out_Convert_task { get; set; }
        public MediaType Out_Media_type { get; set; }

        public string Out_Media_Path;
        public long Duration
        {
            get { return _duration; }
            internal set { }
        }

        /// <summary>
        /// Needs at least one of the Audio or Video flags. With neither, it logs and returns
        /// without setting any property; with a null task, only Out_Media_type is kept.
        /// </summary>
        public MediaEditor(MediaType out_media_type, ConvertTask task)
        {
            if ((out_media_type & MediaType.Audio) == 0 && (out_media_type & MediaType.Video) == 0)
            {
                Log.Error("out_media_type=" + out_media_type);
                return;
            }

            Out_Media_type = out_media_type;

            if (task == null)
            {
                Log.Error("task == null");
                return;
            }
            Out_Convert_task = task;

            Update_OutMediaInfo(true);
        }

        public int Init_Source(bool bplay)
        {
            try
            {
                Update_OutMediaInfo(bplay);

                // The input becomes the "custom" source, and the branches below copy the output's
                // resolution, frame rate, sample rate and channel layout into it, so input and
                // output describe the same format.
                Out_Convert_task.in_file = "custom";

                if ((Out_Media_type & MediaType.Video) != 0)
                {
                    Out_Convert_task.VideoCount = 1;
                    Out_Convert_task.in_reso_h = Out_Convert_task.out_reso_h;
                    Out_Convert_task.in_reso_w = Out_Convert_task.out_reso_w;
                    Out_Convert_task.in_framerate = Out_Convert_task.out_framerate;
                }
                else
                {
                    Out_Convert_task.VideoCount = 0;
                }

                if ((Out_Media_type & MediaType.Audio) != 0)
                {
                    Out_Convert_task.AudioCount = 1;

                    // Audio input is declared as 32-bit float little-endian PCM, whatever the
                    // output codec is.
                    Out_Convert_task.in_acname = "pcm_f32le";
                    Out_Convert_task.in_samplerate = Out_Convert_task.out_samplerate;
                    Out_Convert_task.in_channel_layout = Out_Convert_task.out_channel_layout;
                }
                else
                {
                    Out_Convert_task.AudioCount = 0;
                }
            }
            catch (Exception e)
            {
                // Any exception, such as the null Out_Convert_task left by a failed constructor,
                // is logged and reported as -1 instead of 0.
                Log.Error("Init_Source error:" + e.Message);
                return -1;
            }
            return 0;
        }

        private int Update_OutMediaInfo(bool bplay)
        {
            return 0;
        }

        public static int SaveAvs(string avs_path, ConvertTask out_convert_task, string script = "")
        {
            // On a failed write the task's in_file is left unchanged and -1 is returned.
            var avsPath = WriteScript(avs_path, script);
            if (avsPath != null)
            {
                out_convert_task.in_file = avsPath;
                return 0;
            }
            return -1;
        }

        /// <summary>
        /// avs_path is a bare file name, joined with a backslash to the temp subfolder. The full
        /// written path is returned, or null if the write fails; errors while creating the folder
        /// are not caught and reach the caller.
        /// </summary>
        public static string WriteScript(string avs_path, string script)
        {
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), @"Zenvitor\Video Editor Studio");
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
            avs_path = path + "\\" + avs_path;
            try
            {
                if (File.Exists(avs_path))
                {
                    // Setting the attributes to Normal clears a read-only flag that would
                    // otherwise make WriteAllText throw when it overwrites the file.
                    File.SetAttributes(avs_path, FileAttributes.Normal);
                }
                File.WriteAllText(avs_path, script, Encoding.Default);
            }
            catch (Exception e)
            {
                Log.Error("SaveAvs error: " + e.Message);
                return null;
            }
            return avs_path;
        }

        #region add for editor

        /// <summary>
        /// Only the script step is checked: when WriteScript returns null nothing is encoded, and
        /// the result of FFMpegCommand is not looked at.
        /// </summary>
        internal static void ReverseMedia(string inputPath, string outputPath, float beginTime, float endTime)
        {
            // Invariant culture keeps the decimal point, so 2.5 seconds is written as 2.5 and not
            // 2,5, which the script would read as two separate arguments.
            var script = string.Format(System.Globalization.CultureInfo.InvariantCulture, "RevertFFVideoSource(\"{0}\", {1}, {2})", inputPath, beginTime, endTime);
            var path = WriteScript("revert.avs", script);
            if (path != null)
            {
                // Arguments are separated by '|' instead of spaces. The written script is the
                // input, encoded to H.264 baseline level 3.0 at CRF 28, yuv420p, 30 frames per
                // second, overwriting outputPath.
                var command = Encoding.UTF8.GetBytes("ffmpeg.exe|-i|" + path + "|-vcodec|libx264|-preset|superfast|-profile:v|baseline|-level|3.0|-crf|28|-threads|0|-pix_fmt|yuv420p|-r|30|" + outputPath + "|-y");
                MediaLib.FFMpegCommand(command);
            }
        }
        #endregion
    }
}
