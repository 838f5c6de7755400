using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.Global
{
    /// <summary>
    ///     Predefined file filters of the supported formats.
    /// </summary>
    internal static class SupportedFormats
    {
        #region Predefined filter
      
        /// <summary>
        ///     Gets the files filter which suppported by mediaplayer.
        /// </summary>
        public static string[] Medias
        {
            // A new array is built on each call, so a caller that changes the result cannot change
            // later filters.
            get
            {
                // Entries alternate label, pattern. GetFilter tells a pattern from a label only by
                // its "*." prefix, so a label must not start with "*.", and a label or pattern
                // containing '|' would break the dialog filter format. Keep "*.*" last so "all
                // files" is the final choice, and out of the summary.
                return new[]
                {
                    "Windows Media Video", "*.avi;*.wmv;*.wmp;*.wm;*.asf",
                    "Windows Media Audio", "*.wma;*.wav;*.aif;*.aifc;*.aiff;*.mid;*.midi;*.rmi",
                    "Real", "*.rm;*.ram;*.rmvb;*.rpm;*.ra;*.rt;*.rp;*.smi;*.smil;*.scm",
                    "MPEG Video",
                    "*.mpg;*.mpeg;*.mpe;*.m1v;*.m2v;*.mpv2;*.mp2v;*.dat;*.mp4;*.m4v;*.m4p;*.m4b;*.ts;*.tp;*.tpr;*.pva;*.pss;*.wv;*.evo",
                    "MPEG Audio", "*.mpa;*.mp2;*.m1a;*.m2a;*.m4a;*.aac;*.m2ts;*.m4r",
                    "DVD", "*.vob;*.ac3;*.dts;*.mts;*.dv",
                    "MP3", "*.mp3",
                    "CD Tracks", "*.cda",
                    "Quicktime", "*.mov;*.qt;*.mr;*.3gp;*.3gpp;*.3g2;*.3gp2",
                    "Flash Files", "*.flv;*.f4v",
                    "Playlist", "*.smpl;*.asx;*.m3u;*.pls;*.wvx;*.wax;*.wmx;*.mpcpl",
                    "Others",
                    "*.dvr;*.mxf;*.ivf;*.au;*.snd;*.ogm;*.ogg;*.fli;*.flc;*.flic;*.d2v;*.mkv;*.pmp;*.mka;*.smk;*.bik;*.ratdvd;*.roq;*.drc;*.dsm;*.dsv;*.dsa;*.dss;*.mpc;*.divx;*.vp6;*.ape;*.amr;*.flac;*.tta;*.csf",
                    Languages.Get("all_files", false), "*.*"
                };
            }
        }
            
        /// <summary>
        ///     Gets the audio format filter which suppported by mediaplayer.
        /// </summary>
        public static string[] Audios
        {
            // A subset of Medias, except that "*.ac3" sits under "Others" here and under "DVD"
            // there. Patterns listed in more than one group appear once in the summary.
            get
            {
                return new[]
                {
                    "Windows Media Audio", "*.wma;*.wav;*.aif;*.aifc;*.aiff;*.mid;*.midi;*.rmi",
                    "MPEG Audio", "*.mpa;*.mp2;*.m1a;*.m2a;*.m4a;*.aac;*.m2ts;*.m4r",
                    "MP3", "*.mp3",
                    "CD Tracks", "*.cda",
                    "Others", "*.au;*.snd;*.ogg;*.mka;*.ape;*.amr;*.flac;*.tta;*.ac3",
                    Languages.Get("all_files", false), "*.*"
                };
            }
        }

        /// <summary>
        ///     Gets the image format filter which suppported by used framework.
        /// </summary>
        public static string[] Images
        {
            get
            {
                // A single group with no "*.*" entry, so the dialog offers only these image types.
                return new[]
                {
                    Languages.Get("supported_image", false), "*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.emf;*.wmf;*.exif;*.ico;*.tiff",
                };
            }
        }

        /// <summary>
        ///     Gets the subtitle format filter which suppported by mediaplayer.
        /// </summary>
        public static string[] Subtitles
        {
            get
            {
                return new[]
                {
                    Languages.Get("supported_subtitle", false), "*.ass;*.ssa;*.srt",
                };
            }
        }

        #endregion
             
        /// <summary>
        ///     Get the filter for support medias.
        /// </summary>
        /// <param name="summary">
        ///     If <c>true</c> the filter will sume up another categories;
        ///     If <c>false</c> the filter will only consist of supported
        ///     medias;
        ///     The default value is <c>true</c>.
        /// </param>
        /// <returns>
        ///     The filter for support medias.
        /// </returns>
        public static string GetMediasFilter(bool summary = true)
        {
            // The summary label is looked up under this key, while the group labels come from the
            // Medias array.
            return GetFilter("supported_media", Medias, summary);
        }

        /// <summary>
        ///     Get the filter for support audios.
        /// </summary>
        /// <param name="summary">
        ///     If <c>true</c> the filter will sume up another categories;
        ///     If <c>false</c> the filter will only consist of supported
        ///     medias;
        ///     The default value is <c>true</c>.
        /// </param>
        /// <returns>
        ///     The filter for support audios.
        /// </returns>
        public static string GetAudiosFilter(bool summary = true)
        {
            // The key is passed exactly as spelled. It must match the key in the language
            // resources, or the summary label lookup fails.
            return GetFilter("supported_aduio", Audios, summary);
        }

        /// <summary>
        ///     Get the filter for support images.
        /// </summary>
        /// <param name="summary">
        ///     If <c>true</c> the filter will sume up another categories;
        ///     If <c>false</c> the filter will only consist of supported
        ///     images;
        ///     The default value is <c>true</c>.
        /// </param>
        /// <returns>
        ///     The filter for support images.
        /// </returns>
        public static string GetImagesFilter(bool summary = true)
        {
            return GetFilter("supported_image", Images, summary);
        }

        /// <summary>
        ///     Get the filter for support subtitles.
        /// </summary>
        /// <param name="summary">
        ///     If <c>true</c> the filter will sume up another categories;
        ///     If <c>false</c> the filter will only consist of supported
        ///     medias;
        ///     The default value is <c>true</c>.
        /// </param>
        /// <returns>
        ///     The filter for support subtitles.
        /// </returns>
        public static string GetSubtitlesFilter(bool summary = true)
        {
            return GetFilter("supported_subtitle", Subtitles, summary);
        }

        /// <summary>
        ///     Get the filter for supported formats.
        /// </summary>
        /// <param name="langKey">A keyword corresponding to specified languages of predefined categories.</param>
        /// <param name="formats">The array of predefined categories.</param>
        /// <param name="summary">Specified whether the fitler sume up subcategories.</param>
        /// <returns>The filter string.</returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        static string GetFilter(string langKey, string[] formats, bool summary = true)
        {
            // A label is appended as it is, and a pattern becomes "(pattern)|pattern|". {"MP3",
            // "*.mp3"} gives "MP3(*.mp3)|*.mp3|". The final Trim drops the trailing '|', and also
            // any leading or trailing spaces or pipes. Empty or null lines are appended as
            // nothing.
            string filter = formats.Aggregate(string.Empty, (string result, string line) => string.IsNullOrEmpty(line) || !line.StartsWith("*.")
                                                ? string.Format("{0}{1}", result, line)
                                                : string.Format("{0}({1})|{1}|", result, line)).Trim("| ".ToCharArray());

            // The summary puts one combined entry before the groups, so the dialog selects it
            // first by default. Its patterns are split on ';', made unique by exact text, stripped
            // of "*.*", and sorted ignoring case. For Subtitles this gives
            // "label(*.ass;*.srt;*.ssa)|*.ass;*.srt;*.ssa|" followed by the group entry.
            // Case-differing duplicates such as "*.MP3" and "*.mp3" would both stay.
            if (summary)
                return string.Format("{0}({1})|{1}|{2}", Languages.Get(langKey, false),
                                                                    string.Join(";", formats.Aggregate(string.Empty,
                                                                                    (string result, string line) => string.IsNullOrEmpty(line) || !line.StartsWith("*.")
                                                                                                            ? result
                                                                                                            : string.Format("{0};{1}", result, line)).Trim("; ".ToCharArray()).Split(";".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries).Distinct().Where(
                                                                                                            s => !"*.*".Equals(s)).OrderBy(s => s, Comparer<string>.Create(StringComparer.OrdinalIgnoreCase.Compare))),
                                                                                                           filter);         
            else
                return filter;
        }
    }
}
