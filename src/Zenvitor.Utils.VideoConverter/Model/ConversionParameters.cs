/*
 * Holds the converter's shared settings (profile list, chosen profile and quality, merge flags)
 * and runs batch conversions over every registered ConversionTask. The built-in profiles come from
 * embedded XML, and the chosen profile is restored from and saved to app settings as
 * Base64-encoded XML. Changes to profile or quality are pushed at once to every task in
 * ConversionTask.Instances. StartConvertAll sets each task's concat type, may build a merge
 * profile, and runs all tasks into one temp folder. When every task is done it optionally merges
 * the outputs with MergeFiles and then removes the temp folder.
 */
using Zenvitor.Utils.VideoConverter.Controls.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using Microsoft.CSharp.RuntimeBinder;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

namespace Zenvitor.Utils.VideoConverter.Model
{
    /// <summary>
    /// Bindable model; its private constructor does all loading, so Profiles is filled before the
    /// current profile is chosen.
    /// </summary>
    internal class ConversionParameters : BindableBase
    {
        private bool _currentIsMerge;
        private bool _isMerging;
        private bool _isLastCanceled;

        private Profile _currentProfile;
        private string _currentProfileString;
        private int _currentQuality;

        private ConversionParameters()
        {
            // Deserialize from local source classic profiles
            try
            {
                // Built-in profiles are read from embedded XML; on any failure Profiles stays null
                // and the catch hides the error.
                using (var stringReader = new StringReader(Documents.profile))
                using (var reader = XmlReader.Create(stringReader, new XmlReaderSettings {IgnoreComments = true, IgnoreWhitespace = true, CloseInput = true}))
                    if (new XmlSerializer(typeof(XmlProfiles)).Deserialize(reader) is XmlProfiles value)
                        Profiles = value.Profiles;
            }
            catch
            {
                // ignored
            }

            // Deserialize from local record profile
            try
            {
                // Reads back what the CurrentProfile setter writes: Base64 of ASCII-encoded
                // Profile XML. A missing or corrupt setting simply leaves CurrentProfile null.
                var bytes = Convert.FromBase64String(CallbackService.AppSettingsGet<string>("ConvertCurrentProfile"));
                using (var stringReader = new StringReader(Encoding.ASCII.GetString(bytes)))
                using (var reader = XmlReader.Create(stringReader, new XmlReaderSettings {IgnoreComments = true, IgnoreWhitespace = true, CloseInput = true}))
                    if (new XmlSerializer(typeof(Profile)).Deserialize(reader) is Profile value && value != null)
                        CurrentProfile = value;
            }
            catch
            {
                //ignored
            }

            // Current profile set up
            // Default
            var currentProfile = CurrentProfile ?? Profiles.FirstOrDefault() ??
                                 new Profile
                                 {
                                     Name = "MP4",
                                     Extension = "mp4",
                                     Presets = new[] {new ProfilePreset {Name = "Same as source", Video = new ProfileVideo {Codec = "H.264"}, Audio = new ProfileAudio {Codec = "AAC"}}}
                                 };
            
            // Fallback order is the saved profile, then the first built-in profile, then a
            // hard-coded MP4/H.264/AAC profile. If the saved profile was loaded, this is the same
            // reference, so the comparer treats it as equal.
            CurrentProfile = currentProfile;
            CurrentQuality = 0;

            // Preset names may be localized through Languages.Get, so the display string is
            // rebuilt whenever the language changes.
            Languages.CurrentLanguageChanged += (sender, args) =>
                                                {
                                                    CurrentProfileString = GetCurrentProfileString();
                                                };
        }

        /// <summary>
        /// Get-only, so it is set only by the constructor; it can be null if the embedded XML
        /// failed to load.
        /// </summary>
        public Profile[] Profiles { get; }

        /// <summary>
        /// Summary text of the current profile for display; only GetCurrentProfileString writes it.
        /// </summary>
        public string CurrentProfileString
        {
            get { return _currentProfileString; }
            private set { SetProperty(ref _currentProfileString, value, () => CurrentProfileString); }
        }

        public Profile CurrentProfile
        {
            get { return _currentProfile; }
            set
            {
                // The comparer counts two profiles as equal when they are the same reference, or
                // when both are non-null, Equals holds and their first presets match (or both
                // preset lists are null or empty). A change to a later preset alone is therefore
                // not a change.
                if (SetProperty(ref _currentProfile, value, () => CurrentProfile, (x, y) => (ReferenceEquals(x, y) ||
                                                                                             ((x != null) && (y != null) && x.Equals(y) &&
                                                                                              ((x.Presets.IsNullOrEmpty() && y.Presets.IsNullOrEmpty()) ||
                                                                                               Equals(x.Presets.FirstOrDefault(), y.Presets.FirstOrDefault()))))))
                {
                    CurrentProfileString = GetCurrentProfileString();

                    // Every registered task takes the new profile at once, including tasks already
                    // in the list.
                    ConversionTask.Instances.Keys.ForEach(task => task.OutProfile = CurrentProfile);

                    // Choosing a profile named GIF, in any letter case, turns merging off.
                    if (string.Equals("GIF", CurrentProfile.Name, StringComparison.OrdinalIgnoreCase)) CurrentIsMerge = false;

                    try
                    {
                        using (var writer = new StringWriter())
                        {
                            // Empty namespaces and no XML declaration keep the stored XML short;
                            // the constructor reads this same format back.
                            using (var xmlWriter = XmlWriter.Create(writer, new XmlWriterSettings {Indent = true, CheckCharacters = false, OmitXmlDeclaration = true}))
                                new XmlSerializer(typeof(Profile)).Serialize(xmlWriter, CurrentProfile, new XmlSerializerNamespaces(new[] {new XmlQualifiedName()}));
                            CallbackService.AppSettingsSet("ConvertCurrentProfile", Convert.ToBase64String(Encoding.ASCII.GetBytes(writer.ToString())));
                        }
                    }
                    catch
                    {
                        //ignored
                    }
                }
            }
        }

        public int CurrentQuality
        {
            get { return _currentQuality; }
            set
            {
                // Quality fans out to every task only when SetProperty reports a real change.
                if (SetProperty(ref _currentQuality, value, () => CurrentQuality))
                    ConversionTask.Instances.Keys.ForEach(task => task.Quality = CurrentQuality);
            }
        }

        public bool CurrentIsMerge
        {
            get { return _currentIsMerge; }
            set { SetProperty(ref _currentIsMerge, value, () => CurrentIsMerge); }
        }

        public bool IsMerging
        {
            get { return _isMerging; }
            set { SetProperty(ref _isMerging, value, () => IsMerging); }
        }

        public bool IsLastCanceled
        {
            get { return _isLastCanceled; }
            set { SetProperty(ref _isLastCanceled, value, () => IsLastCanceled); }
        }

        /// <summary>
        /// Returns a stream that emits once, after all tasks finish. It emits each task's first two
        /// result items as pairs, plus the merge result. The merge result is a bool? success flag
        /// and the merged path, with (null, null) when no merge happened or it was cancelled.
        /// </summary>
        public IObservable<Tuple<Tuple<string, string>[], Tuple<bool?, string>>> StartConvertAll(ConversionTask[] tasks = null, Profile profile = null, string tempDir = null, Form ownerForMerge = null)
        {
            IsLastCanceled = false;
            // A null argument means every registered task; the array copy fixes the set even if
            // Instances changes later.
            tasks = (tasks ?? ConversionTask.Instances.Keys).ToArray();

            // Nothing to run: emit one empty result with no merge and complete.
            if (tasks.IsNullOrEmpty()) return Observable.Return(Tuple.Create(new Tuple<string, string>[] { }, new Tuple<bool?, string>(null, null)));

            if (string.IsNullOrWhiteSpace(tempDir))
                tempDir = Path.Combine(CallbackService.AppSettingsGet<string>("ConvertOutputDir"), $"temp_{DateTimeOffset.Now:yyyyMMddHHmmssfffffff}");

            try
            {
                var dir = new DirectoryInfo(tempDir);
                new System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.AllAccess, dir.FullName).Demand();
                dir.Create();
            }
            catch
            {
                //ignored
            }

            profile = profile ?? CurrentProfile;
            // Merging needs every task to agree on the concat type and, for video, on one frame
            // size and rate. So the merge profile gets its size and rate from the profile or the
            // first video task.
            if (CurrentIsMerge)
            {
                var minProfile = profile.Presets[0].Video;
                if (minProfile == null)
                    tasks.ForEach(task => task.Task.concat_type = Media.FFMpeg.ConcatType.COVERT_NULLVIDEO);
                else
                {
                    // Video-only concat is chosen only when no task has an audio stream
                    // (audio_stream == -1) and none has external audio; one task with audio makes
                    // all of them audio+video.
                    if (tasks.All(task => task.Task.audio_stream == -1 && task.Task.external_audioinfo == null))
                        tasks.ForEach(task => task.Task.concat_type = Media.FFMpeg.ConcatType.COVERT_ONLYVIDEO);
                    else
                        tasks.ForEach(task => task.Task.concat_type = Media.FFMpeg.ConcatType.COVERT_AUDIOVIDEO);
                    
                    // The frame rate is parsed only to test that it is numeric; the parsed value
                    // is discarded.
                    var hasCustomFrameRate = double.TryParse(minProfile.FrameRate, NumberStyles.Any, CultureInfo.InvariantCulture, out _);
                    var hasCustomSize = !string.IsNullOrEmpty(minProfile.Width) && !string.IsNullOrEmpty(minProfile.Height);

                    // Both size and frame rate must be set in the profile for it to be used
                    // unchanged; otherwise a copy is built with the missing values filled in.
                    if (!hasCustomSize || !hasCustomFrameRate)
                    {
                        // First non-audio task as source
                        var sourceTask = tasks.FirstOrDefault(task => !task.IsAudio);
                        Size? cropSize = null;
                        if (sourceTask?.IsCrop == true)
                        {
                            // For a cropped source the profile width/height win when numeric;
                            // otherwise the source resolution is used.
                            var sourceWidth = int.TryParse(minProfile.Width, NumberStyles.Any, CultureInfo.InvariantCulture, out var w) ? w : sourceTask.Task.in_reso_w;
                            var sourceHeight = int.TryParse(minProfile.Height, NumberStyles.Any, CultureInfo.InvariantCulture, out var h) ? h : sourceTask.Task.in_reso_h;
                            var cropRect = new Rectangle();
                            // GetCropRect gets the crop's aspect ratio: a 1920x1080 frame with a
                            // 4:3 crop gives ratio 1.333, and the resulting width and height
                            // become the output size.
                            Media.FFMpeg.CommonClass.GetCropRect(ref cropRect, sourceWidth, sourceHeight, sourceTask.Task.crop_rect.Width / (double)sourceTask.Task.crop_rect.Height);
                            cropSize = new Size(cropRect.Width, cropRect.Height);
                        }
                        // A new Profile and preset with a fresh Guid are built, so the shared
                        // profile object itself is not changed.
                        var par = new Profile(profile)
                                  {
                                      Presets = new[]
                                                {
                                                    new ProfilePreset(profile.Presets[0])
                                                    {
                                                        Guid = Guid.NewGuid(),
                                                        Video = new ProfileVideo(minProfile)
                                                        {
                                                            Width = cropSize?.Width.ToString(CultureInfo.InvariantCulture) ?? (hasCustomSize ? minProfile.Width : sourceTask == null ? "320" : Convert.ToString(sourceTask.Task.in_reso_w, CultureInfo.InvariantCulture)),
                                                            Height = cropSize?.Height.ToString(CultureInfo.InvariantCulture) ?? (hasCustomSize ? minProfile.Height : sourceTask == null ? "240" : Convert.ToString(sourceTask.Task.in_reso_h, CultureInfo.InvariantCulture)),
                                                            FrameRate = hasCustomFrameRate ? minProfile.FrameRate : sourceTask == null ? "24" : Convert.ToString(sourceTask.Task.in_framerate, CultureInfo.InvariantCulture)
                                                        }
                                                    }
                                                }
                                  };
                        profile = par;
                    }
                }
            }
            else
            {
                tasks.ForEach(task => task.Task.concat_type = Media.FFMpeg.ConcatType.COVERT_NONE);
            }

            // IsMerging is published before any task starts so bound UI sees the mode.
            IsMerging = CurrentIsMerge;

            // The Select runs inside Merge's enumeration, which Rx performs on subscription, so
            // tasks start only when the caller subscribes.
            return tasks
                    .Select(task =>
                            {
                                task.DestDirectory = tempDir;
                                var result = new Subject<Tuple<string, string, string>>();
                                task.OutProfile = profile;
                                // Each task reports through its own subject; ToArray below waits
                                // for every subject to complete.
                                task.StartConvert(result);
                                return result;
                            })
                    .Merge()
                    .ToArray()
                    .Select(results =>
                            {
                                var mergeResult = new Tuple<bool?, string>(null, null);
                                // MergeFiles gets the first and third items of each result; the
                                // third is used as the converted file's path.
                                if (CurrentIsMerge)
                                    mergeResult = MergeFiles(ownerForMerge, results.Select(tuple => Tuple.Create(tuple.Item1, tuple.Item3)).ToArray());
                                return Tuple.Create(results.Select(tuple => Tuple.Create(tuple.Item1, tuple.Item2)).ToArray(), mergeResult);
                            })
                    .Do(result => Observable.Interval(TimeSpan.FromMilliseconds(400)).Take(5).Subscribe(i =>
                                                                                                       {
                                                                                                           try
                                                                                                           {
                                                                                                               // Recursive delete only when merging and the merge
                                                                                                               // succeeded. Otherwise only an already-empty temp
                                                                                                               // folder is removed, so converted files survive a
                                                                                                               // failed or cancelled merge or a plain conversion.
                                                                                                               // The timer retries five times, 400 ms apart,
                                                                                                               // because files may still be held open just after
                                                                                                               // conversion ends.
                                                                                                               Directory.Delete(tempDir, CurrentIsMerge && result.Item2.Item1 == true);
                                                                                                           }
                                                                                                           catch
                                                                                                           {
                                                                                                               //ignore
                                                                                                           }
                                                                                                       }));
        }

        /// <summary>
        /// Setting IsLastCanceled before stopping lets completion handlers tell a cancel from a
        /// normal finish.
        /// </summary>
        public void StopConvertAll()
        {
            IsLastCanceled = true;
            ConversionTask.Instances.Keys.ForEach(task => task.StopConvert());
        }

        public void PauseConvertAll()
        {
            ConversionTask.Instances.Keys.ForEach(task => task.PauseConvert());
        }

        public void ResumeConvertAll()
        {
            ConversionTask.Instances.Keys.ForEach(task => task.ResumeConvert());
        }

        /// <summary>
        /// Builds text from the first preset only. Example: MP4, preset "Same as source", H.264
        /// with no size and AAC at "128" gives "MP4 - Same as source (H.264; AAC, 128Kbps, " plus
        /// the channels text and ")". A bitrate of "-1" or empty is left out.
        /// </summary>
        private string GetCurrentProfileString()
        {
            if (CurrentProfile == null) return string.Empty;

            if ((CurrentProfile.Presets == null) || (CurrentProfile.Presets.Length == 0))
                return $"{CurrentProfile.Name}";

            var audioCodec = CurrentProfile.Presets[0].Audio == null ? string.Empty : $"{CurrentProfile.Presets[0].Audio.Codec}, {(string.IsNullOrEmpty(CurrentProfile.Presets[0].Audio.BitRate) || string.Equals(CurrentProfile.Presets[0].Audio.BitRate, "-1", StringComparison.OrdinalIgnoreCase) ? string.Empty : $"{CurrentProfile.Presets[0].Audio.BitRate}Kbps, ")}{new DisplayString(CurrentProfile.Presets[0].Audio.Channels)}";
            // A preset Key, when present, is translated through Languages.Get instead of using the
            // raw name. Width and height are joined by "x" only when both are set, so a width
            // alone prints as just the width.
            return $"{CurrentProfile.Name} - {(string.IsNullOrEmpty(CurrentProfile.Presets[0].Key) ? CurrentProfile.Presets[0].Name : Languages.Get(CurrentProfile.Presets[0].Key, false))} ({(CurrentProfile.Presets[0].Video == null ? audioCodec : string.IsNullOrEmpty(CurrentProfile.Presets[0].Video.Width) && string.IsNullOrEmpty(CurrentProfile.Presets[0].Video.Height) ? $"{CurrentProfile.Presets[0].Video.Codec}{(string.IsNullOrEmpty(audioCodec) ? string.Empty : "; ")}{audioCodec}" : $"{CurrentProfile.Presets[0].Video.Codec}, {CurrentProfile.Presets[0].Video.Width}{(string.IsNullOrEmpty(CurrentProfile.Presets[0].Video.Width) || string.IsNullOrEmpty(CurrentProfile.Presets[0].Video.Height) ? string.Empty : "x")}{CurrentProfile.Presets[0].Video.Height}{(string.IsNullOrEmpty(audioCodec) ? string.Empty : "; ")}{audioCodec}")})";
        }

        /// <summary>
        /// Merges only output files that exist. Two or more go through ContactFiles, one is moved
        /// to the merged name, and none gives (null, null).
        /// </summary>
        private static Tuple<bool?, string> MergeFiles(Form ownerForMerge, Tuple<string, string>[] results)
        {
            var outputDir = CallbackService.AppSettingsGet<string>("ConvertOutputDir");
            // Failed or cancelled tasks leave no file, so they drop out here and do not break the
            // merge.
            var files = results.Where(tuple => File.Exists(tuple.Item2)).ToArray();
            if (files.Length > 1)
            {
                if (ownerForMerge != null)
                {
                    // With an owner form, the merge runs behind a modal progress dialog on the
                    // form's thread, and the owner is disabled until the dialog closes.
                    return ownerForMerge.InvokeIfRequired(new Func<Tuple<bool?, string>>(() =>
                                                          {
                                                              using (var win = new FormProgress())
                                                              {
                                                                  win.FormClosed += (o, args) => ownerForMerge.Enabled = true;

                                                                  var task = new Task<Tuple<bool?, string>>(obj =>
                                                                                                            {
                                                                                                                // Files and form travel in an anonymous state
                                                                                                                // object, read back through dynamic.
                                                                                                                var tuples = (Tuple<string, string>[])((dynamic)obj).files;
                                                                                                                var form = (FormProgress)((dynamic)obj).form;
                                                                                                                // Invoke moves the style change onto the dialog's UI
                                                                                                                // thread, since the task body may run elsewhere.
                                                                                                                form.Invoke(new Action(() =>
                                                                                                                                        {
                                                                                                                                            form.Style = ProgressBarStyle.Marquee;
                                                                                                                                        }));
                                                                                                                // The merged name is the first source's file name
                                                                                                                // plus "_Merged" with the first output's extension:
                                                                                                                // "clip.avi" converted to "clip.mp4" gives
                                                                                                                // "clip_Merged" and ".mp4". ContactFiles returning
                                                                                                                // zero or more counts as success.
                                                                                                                var mergedPath = outputDir.GetValidPath($"{Path.GetFileNameWithoutExtension(tuples[0].Item1)}_Merged", Path.GetExtension(tuples[0].Item2));
                                                                                                                return new Tuple<bool?, string>(Media.FFMpeg.CommonClass.ContactFiles(mergedPath, tuples.Select(tuple => tuple.Item2).ToList()) >= 0, mergedPath);
                                                                                                            },
                                                                                                            new
                                                                                                            {
                                                                                                                files = files,
                                                                                                                form = win
                                                                                                            });
                                                                  // The task is handed to the dialog rather than
                                                                  // started here.
                                                                  win.Task = task;
                                                                  ownerForMerge.Enabled = false;
                                                                  // A result is used only when the dialog closes with
                                                                  // OK and the task finished without fault; anything
                                                                  // else is reported as no merge.
                                                                  if (win.ShowDialog(ownerForMerge) == DialogResult.OK)
                                                                      if (task.IsCompleted && !task.IsFaulted)
                                                                          return task.IsCanceled ? new Tuple<bool?, string>(null, null) : task.Result;
                                                                  return new Tuple<bool?, string>(null, null);
                                                              }
                                                          })) as Tuple<bool?, string>;
                }

                // Without an owner form the merge runs directly on the calling thread.
                var validPath = outputDir.GetValidPath($"{Path.GetFileNameWithoutExtension(files[0].Item1)}_Merged", Path.GetExtension(files[0].Item2));
                return new Tuple<bool?, string>(Media.FFMpeg.CommonClass.ContactFiles(validPath, files.Select(tuple => tuple.Item2).ToList()) >= 0, validPath);
            }

            if (files.Length == 1)
            {
                var validPath = outputDir.GetValidPath($"{Path.GetFileNameWithoutExtension(files[0].Item1)}_Merged", Path.GetExtension(files[0].Item2));

                // i counts attempts; it ends below 5 only when a break follows a successful move,
                // or a successful copy and delete.
                var i = 0;
                for (; i < 5; i++)
                {
                    var fileInfo = new FileInfo(files[0].Item2);
                    try
                    {
                        // A move can fail while the file is still held open, so on failure the
                        // code tries copy-then-delete and then the next attempt.
                        fileInfo.MoveTo(validPath);
                    }
                    catch (Exception ex)
                    {
                        AnotarLogger.Warn("MoveTo Dest: " + validPath, ex);
                        try
                        {
                            fileInfo.CopyTo(validPath, true);
                            fileInfo.Delete();
                            break;
                        }
                        catch(Exception ex2)
                        {
                            AnotarLogger.Error("CopyTo Dest: " + validPath, ex2);
                        }

                        continue;
                    }

                    break;
                }

                // Five failures leave i at 5, giving false with the intended path.
                return new Tuple<bool?, string>(i < 5, validPath);
            }
            return new Tuple<bool?, string>(null, null);
        }
        /// <summary>
        /// The logger is named after the declaring type, ConversionParameters.
        /// </summary>
        private static log4net.ILog AnotarLogger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
    }
}
