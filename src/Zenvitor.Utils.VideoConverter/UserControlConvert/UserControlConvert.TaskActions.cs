/*
 * Handles the per-row actions of the conversion grid. It keeps the output path box in step with
 * the app setting and opens a player window or a modeless editor for a task. It shows a size
 * dialog that turns a target file size into custom bitrates, and a popup list for picking a task's
 * audio track. All of these act on a shared ConversionTask and its inner Task, and refresh
 * dgvConversions after a change so the grid shows the new values.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        /// <summary>
        /// Reacts only to the "ConvertOutputDir" property; any other setting change is ignored.
        /// </summary>
        private void AppSettingsServiceOnAppSettingsChanged(Object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "ConvertOutputDir")
            {
                textOutput.Text = CallbackService.AppSettingsGet<String>("ConvertOutputDir");
            }
        }

        /// <summary>
        /// Opens a non-modal player only when the task has an inner Task and this control sits on a
        /// form; by default size mode 1 and autoplay.
        /// </summary>
        private void PlayTask(ConversionTask conversionTask, Int32 initialSizeMode = 1, Boolean initialPlay = true)
        {
            if (conversionTask != null && conversionTask.Task != null && FindForm() != null)
            {
                new FormPlayer()
                {
                    CloseOnForceStop = true,
                    PlayTask = conversionTask,
                    InitialSizeMode = initialSizeMode,
                    InitialPlay = initialPlay
                }.Show();
            }
        }
        /// <summary>
        /// Opens the editor modeless but disables the host form meanwhile, so it acts modally while
        /// other windows keep running.
        /// </summary>
        private void EditTask(ConversionTask conversionTask)
        {
            if (conversionTask != null && conversionTask.Task != null)
            {
                var form = FindForm();
                if (form != null)
                {
                    var formEditor = new FormEditor(conversionTask);
                    // The handler is attached before the form is disabled and shown, so closing
                    // the editor always re-enables the host form.
                    formEditor.FormClosed += (o, args) => form.Enabled = true;
                    form.Enabled = false;
                    formEditor.Show(form);
                }
            }
        }
        /// <summary>
        /// Asks the user for a target output size and turns it into custom bitrates, or returns the
        /// task to the global quality preset.
        /// </summary>
        private void SetTaskSize(ConversionTask conversionTask)
        {
            if (conversionTask != null && conversionTask.Task != null)
            {
                // Codec names are lower-cased and a null codec becomes an empty string, so the
                // match ignores case and a missing codec never matches.
                if ((conversionTask.IsToAudio && new String[] { "mp2", "flac", "pcm_s16le", "pcm_s16be" }.Contains((conversionTask.Task.out_acname ?? String.Empty).ToLowerInvariant())) //音频格式内音频编码不能设置
                  || (!conversionTask.IsToAudio && new String[] { "dvvideo" }.Contains((conversionTask.Task.out_vcname ?? String.Empty).ToLowerInvariant()))) //视频格式内视频编码不能设置
                {
                    return;
                }

                var convertTask = conversionTask.Task;
                var timeList = convertTask.clip_time_list;
                // Without clips, the input duration is divided by pts_rate, e.g. 100 s at rate 2
                // gives 50 s; with clips, clip durations are summed and multiplied by 10 ticks,
                // i.e. read as microseconds, so 2,000,000 + 3,000,000 gives 5 s.
                var outDuration = TimeSpan.FromTicks(timeList.IsNullOrEmpty()
                  ? Convert.ToInt64(conversionTask.InDuration.Ticks / convertTask.pts_rate)
                  : timeList.Sum(clip => clip.clip_duration) * 10);
                // Audio-only output zeroes the picture fields, the frame rate falls back to the
                // input rate when none is set, and the video bitrate is 0 when qscale is 0 or
                // more; bitrates are divided by 1000 here and multiplied back when stored.
                var outputInfo = new OutputMediaFileInfo()
                {
                    Width = conversionTask.IsToAudio ? 0 : convertTask.out_reso_w,
                    Height = conversionTask.IsToAudio ? 0 : convertTask.out_reso_h,
                    Framerate = conversionTask.IsToAudio ? 0 : convertTask.out_framerate > 0 ? convertTask.out_framerate : convertTask.in_framerate,
                    Duration = outDuration.TotalSeconds,
                    Audio_bitrate = convertTask.out_abitrate / 1000,
                    Video_bitrate = conversionTask.IsToAudio || convertTask.qscale >= 0 ? 0 : convertTask.out_vbitrate / 1000,
                    ACodec_name = convertTask.out_acname,
                    VCodec_name = convertTask.out_vcname
                };
                var form = FindForm();
                if (form != null)
                {
                    // The dialog opens in custom mode if either custom bitrate is already set,
                    // with the size range widened outward by Floor and Ceiling.
                    using (var formConvertSizeLimit = new FormConvertSizeLimit() { Custom = conversionTask.CustomVideoBitRate != null || conversionTask.CustomAudioBitRate != null, CustomSize = outputInfo.OutputSize, CustomSizeMin = Math.Floor(outputInfo.MinVideoOutputSize), CustomSizeMax = Math.Ceiling(outputInfo.MaxVideoOutputSize) })
                    {
                        // The using block disposes the dialog after ShowDialog returns, and
                        // FormClosed re-enables the host form.
                        formConvertSizeLimit.FormClosed += (o, args) => form.Enabled = true;
                        form.Enabled = false;
                        if (formConvertSizeLimit.ShowDialog(form) == DialogResult.OK)
                        {
                            if (formConvertSizeLimit.Custom)
                            {
                                // The bitrates are read back from outputInfo only after OutputSize
                                // is assigned, then stored in bps on both the task and the custom
                                // fields; Quality -1 goes with this custom mode.
                                outputInfo.OutputSize = formConvertSizeLimit.CustomSize;
                                conversionTask.CustomVideoBitRate = convertTask.out_vbitrate = outputInfo.Video_bitrate * 1000;
                                conversionTask.CustomAudioBitRate = convertTask.out_abitrate = outputInfo.Audio_bitrate * 1000;
                                conversionTask.Quality = -1;
                            }
                            else
                            {
                                // Leaving custom mode clears both custom bitrates and restores the
                                // current global quality.
                                conversionTask.CustomVideoBitRate = conversionTask.CustomAudioBitRate = null;
                                conversionTask.Quality = Singleton<ConversionParameters>.Instance.CurrentQuality;
                            }
                            dgvConversions.Refresh();
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Shows a drop-down under the grid cell given in screen coordinates for choosing the audio
        /// source: a source stream, an external file, a history entry, none or a new file.
        /// </summary>
        private void SetTaskAudio(ConversionTask conversionTask, Rectangle rectangle)
        {
            if (conversionTask != null)
            {
                // Drops history entries marked New or whose file is gone; ToArray snapshots the
                // keys so removal does not change the sequence being read.
                conversionTask.AudiosHistory.Keys.Where(item => item.IsNew || item.AudioInfo != null && !File.Exists(item.AudioInfo.AudioPath)).ToArray().ForEach(item => conversionTask.AudiosHistory.TryRemove(item, out _)); //清除不存在的音频资源
                // SettingTaskAudio is true while the popup is open, so a second click on the cell
                // does not open another popup.
                if (conversionTask.Task != null && !conversionTask.SettingTaskAudio)
                {
                    var task = conversionTask.Task;
                    var listBox = new ImageListBox()
                    {
                        Dock = DockStyle.Fill,
                        ItemHeight = 20.GetScaledValue(DpiEx.ScaleXY.Y),
                        ItemCornerRadius = new ArcRadiusF(3),
                        NormalBackColor = Color.FromArgb(246, 247, 247),
                        HoverBackColor = Color.FromArgb(231, 231, 232),
                        DownBackColor = Color.FromArgb(216, 216, 217),
                        NormalForeColor = Color.FromArgb(102, 102, 102),
                        ClickToClose = true
                    };
                    // Item order: current external audio first, then history, then the source
                    // streams, then Empty and New for video output only; the selection logic below
                    // depends on this order.
                    if (conversionTask.Task.external_audioinfo != null)
                    {
                        var profile = new ProfileAudio((Zenvitor.VideoConverter.Resources.ExternalAudioInfo)conversionTask.Task.external_audioinfo);
                        listBox.Items.Add(profile);
                        listBox.Items.AddRange(conversionTask.AudiosHistory.Keys.Where(item => item != profile).OfType<Object>().ToArray());
                    }
                    else
                    {
                        listBox.Items.AddRange(conversionTask.AudiosHistory.Keys.OfType<Object>().ToArray());
                    }
                    if (conversionTask.InProfile != null && !conversionTask.InProfile.Audios.IsNullOrEmpty())
                    {
                        listBox.Items.AddRange(conversionTask.InProfile.Audios.SelectMany(profile => profile.StreamInfos).OfType<Object>().ToArray());
                    }
                    if (!conversionTask.IsToAudio)
                    {
                        listBox.Items.AddRange(new Object[] { ProfileAudio.Empty, ProfileAudio.New });
                    }
                    using (var g = CreateGraphics())
                    {
                        // Width is the widest item text plus 9 scaled pixels, plus 20 for a
                        // scrollbar above 8 items, but never narrower than the cell; height shows
                        // at most 8 rows plus 2 scaled pixels, e.g. 10 items of height 20 give
                        // 162.
                        var ceil = listBox.Items.OfType<Object>()
                          .Select(o => listBox.GetItemText(o))
                          .Max(s => Math.Ceiling(g.MeasureString(s, listBox.Font).Width));
                        listBox.Size = new Size(Convert.ToInt32(Math.Max(rectangle.Width, ceil + 9.GetScaledValue(DpiEx.ScaleXY.X) + (listBox.Items.Count > 8 ? 20 : 0))), Convert.ToInt32((Math.Max(0, Math.Min(listBox.Items.Count, 8)) * listBox.ItemHeight) + 2.GetScaledValue(DpiEx.ScaleXY.Y)));
                    }
                    // An external audio track is always item 0, so it is selected directly.
                    if (conversionTask.Task.external_audioinfo != null)
                    {
                        listBox.SelectedIndex = 0;
                    }
                    else if (task.audio_stream != -1)
                    {
                        // The stream's position among StreamInfo items is found first and then
                        // shifted by the number of file-backed ProfileAudio items listed ahead of
                        // the streams.
                        var infoIndex = listBox.Items.OfType<StreamInfo>().Select((info, index) => new
                        {
                            info,
                            index
                        }).FirstOrDefault(item => item.info.Index == task.audio_stream);
                        if (infoIndex != null)
                        {
                            // Example: two history files and the chosen stream second among
                            // streams gives index 1 + 2 = 3; Clamp keeps the index inside the
                            // list.
                            listBox.SelectedIndex = (infoIndex.index + listBox.Items.OfType<ProfileAudio>().Count(profile => profile.AudioInfo != null)).Clamp(0, listBox.Items.Count - 1);
                        }
                    }
                    else
                    {
                        // With no stream and no external audio, Count - 2 lands on
                        // ProfileAudio.Empty when Empty and New are last.
                        listBox.SelectedIndex = (listBox.Items.Count - 2).Clamp(0, listBox.Items.Count - 1);
                    }
                    var popup = new Popup(listBox) { Host = { BackColor = Color.FromArgb(246, 247, 247) } };
                    popup.Opened += (sender, args) =>
                    {
                        conversionTask.SettingTaskAudio = true;
                    };
                    popup.Closing += (sender, args) =>
                    {
                        // When the mouse is over the cell, the flag stays set so the click that
                        // closes the popup does not open it again at once.
                        if (!rectangle.Contains(Control.MousePosition))
                        {
                            conversionTask.SettingTaskAudio = false;
                        }
                    };
                    popup.Closed += (sender, args) => //下拉内Item点击Close时不会触发
                    {
                        // A stream choice clears the external audio; an external choice sets
                        // audio_stream to -1, so only one source is active.
                        var selectedItem = listBox.SelectedItem;
                        if (selectedItem is StreamInfo)
                        {
                            var info = (StreamInfo)selectedItem;
                            task.audio_stream = info.Index;
                            task.external_audioinfo = null;
                        }
                        else if (selectedItem is ProfileAudio)
                        {
                            var profile = (ProfileAudio)selectedItem;
                            if (profile.IsNew)
                            {
                                // One file is taken from the open dialog and must exist, and the
                                // result is handled on this control's scheduler so grid updates
                                // run on the UI thread.
                                RxExt.GetOpenFilePaths(SupportedFormats.GetAudiosFilter(true), false).Select(strings => strings.FirstOrDefault()).Where(File.Exists).Take(1).ObserveOn(new ControlSchedulerEx(this)).Subscribe(file =>
                                {
                                    var duration = CommonClass.GetMediaDuration(file, true);
                                    // A negative duration means the file could not be read as
                                    // media, so it is neither recorded nor applied.
                                    if (duration >= 0)
                                    {
                                        var info = new Zenvitor.VideoConverter.Resources.ExternalAudioInfo()
                                        {
                                            AudioPath = file,
                                            Duration = duration
                                        };
                                        // The new file is added to the history as a key with a
                                        // null value, so it is listed the next time the popup
                                        // opens.
                                        conversionTask.AudiosHistory[new ProfileAudio(info)] = null;
                                        task.audio_stream = -1;
                                        task.external_audioinfo = (Zenvitor.Media.FFMpeg.ExternalAudioInfo)info;
                                        dgvConversions.Refresh();
                                    }
                                });
                            }
                            else
                            {
                                task.audio_stream = -1;
                                task.external_audioinfo = (Zenvitor.Media.FFMpeg.ExternalAudioInfo)profile.AudioInfo;
                            }
                        }
                        // Runs right away on close, so for New the grid refreshes again once the
                        // chosen file is applied.
                        dgvConversions.Refresh();
                    };
                    // The cell rectangle is in screen coordinates, so its bottom-left corner is
                    // converted to grid coordinates and the popup opens one scaled pixel below it.
                    popup.Show(dgvConversions, dgvConversions.PointToClient(new Point(rectangle.Left, rectangle.Bottom + 1.GetScaledValue(DpiEx.ScaleXY.X))), ToolStripDropDownDirection.BelowRight);
                }
            }
        }
    }
}
