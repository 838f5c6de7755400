using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    /// <summary>
    /// Loading each tab from the task, the preview and saving on OK. Edits go to EditTask, a copy
    /// of the task; OK writes them back, any other close drops them and restores the watermarks.
    /// </summary>
    internal partial class FormEditor : FormBase
    {
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (InDesigner) return;
            // The time boxes follow the selected range; their changes go back to it only when
            // the user makes them.
            trackPlayerProgress.ClipRangesChanging += (sender, args) => _suppressTrimUpDownValueChanged = true;
            trackPlayerProgress.ClipRangesChanged += (sender, args) => _suppressTrimUpDownValueChanged = false;
            PlayerService.Initialize(new PlayerService.PlayerComponents(picPlayer)
            {
                ChkStart = chkPlayerStart,
                BtnPrev = btnPrev,
                BtnNext = btnNext,
                TrackProgress = trackPlayerProgress,
                LblProgress = lblPlayerProgress,
                DrpbtnVolume = drpbtnPlayerVolume
            });
            PlayerService.SetTask(picPlayer, ConversionTask, false);
            LoadTrim();
            LoadAdjust();
            LoadEffect();
            LoadSubtitle();
            RefreshPlayer();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            if (e.Cancel) return;
            chkAdjustCrop.Checked = false;
            PlayerService.EditWatermarks(picPlayer, false);
            PlayerService.SetPlay(picPlayer, null);
            if (DialogResult == DialogResult.OK)
                SaveTask();
            else
                LoadWatermark();
        }

        /// <summary>
        /// Shows the edits in the player.
        /// </summary>
        private void RefreshPlayer()
        {
            PlayerService.SetParameters(picPlayer, EditTask);
        }

        /// <summary>
        /// The task's kept parts (microseconds) become ranges of the time bar (milliseconds); in
        /// cut mode the ranges are the parts between them.
        /// </summary>
        private void LoadTrim()
        {
            var task = ConversionTask.Task;
            var duration = task.duration / 1000;
            trackPlayerProgress.MinValue = 0;
            trackPlayerProgress.MaxValue = (int)Math.Min(int.MaxValue, duration);
            trackPlayerProgress.ClipRanges.Clear();
            var kept = (task.clip_time_list ?? new List<ClipInfo>()).Select(clip => new ClipRange { Left = clip.clip_start / 1000, Right = (clip.clip_start + clip.clip_duration) / 1000 }).ToList();
            var ranges = ConversionTask.IsTrimKeep || kept.Count == 0 ? kept : Complement(kept, duration);
            ranges.ForEach(range => trackPlayerProgress.ClipRanges.Add(range));
            _isTrimKeep = ConversionTask.IsTrimKeep;
            cmbTrimPreferences.SelectedIndex = _isTrimKeep ? 0 : 1;
            trackPlayerProgress.IsKeepSections = _isTrimKeep;
            EditTask.clip_time_list = task.clip_time_list?.ToList();
        }

        private void LoadAdjust()
        {
            var task = ConversionTask.Task;
            chkAdjustCrop.Checked = false;
            _isCrop = ConversionTask.IsCrop;
            _isCropOriginal = ConversionTask.IsCropOriginal;
            udlongAdjustSynchronize.SuspendValueChanged();
            udlongAdjustSynchronize.Value = -task.adelay / 1000;
            udlongAdjustSynchronize.ResumeValueChanged(false);
            var aspect = _isCropOriginal ? Languages.Get("original_size", false)
                         : _isCrop ? Languages.Get("croparea_size", false)
                         : new[] { "16:9", "4:3", "2.35:1" }.FirstOrDefault(ratio => Math.Abs(RatioValue(ratio) - (double.TryParse(task.aspect_ratio, NumberStyles.Any, CultureInfo.InvariantCulture, out var value) ? value : 0)) < 0.001);
            cmbAdjustAspectRatio.SelectedItem = cmbAdjustAspectRatio.Items?.FirstOrDefault(item => Equals(Convert.ToString(item), aspect));
            SetUpDownAdjustTargets(task.crop_rect, new Size(task.in_reso_w, task.in_reso_h));
        }

        private void LoadEffect()
        {
            var task = ConversionTask.Task;
            udlongEffectBrightness.Value = task.brightness;
            udlongEffectContrast.Value = task.contrast;
            udlongEffectSaturation.Value = task.saturation;
            udlongEffectVolume.Value = task.volume;
            uddoubleEffectSpeed.Value = task.pts_rate;
        }

        /// <summary>
        /// Puts back the watermarks the task had when the editor opened.
        /// </summary>
        private void LoadWatermark()
        {
            var source = ConversionTask.WatermarksSource;
            source.Clear();
            _originWatermarks.DeepClone().ForEach(watermark =>
            {
                watermark.SetImageAttributes();
                source.Add(watermark);
            });
        }

        private void LoadSubtitle()
        {
            var info = ConversionTask.Task.sub_info;
            txtSubtitleFile.Text = info?.subtitles_path ?? string.Empty;
            cmbSubtitleCharset.Tag = info == null || info.codec_page <= 0 ? null : info.codec_page.ToString(CultureInfo.InvariantCulture);
            EditTask.sub_info = ConversionTask.Task.sub_info.DeepClone();
            EditTask.subtitle_stream = ConversionTask.Task.subtitle_stream;
        }

        private void WatermarksSourceOnPositionChanged(object sender, EventArgs e)
        {
            if (sender is BindingSource source && formEditorWatermarkBindingSource.Position != source.Position)
                formEditorWatermarkBindingSource.Position = source.Position;
        }

        /// <summary>
        /// Writes the edits back: the time bar's ranges as kept parts, the adjust, effect and
        /// subtitle settings, then the output profile again so sizes follow the crop.
        /// </summary>
        private void SaveTask()
        {
            var duration = ConversionTask.Task.duration / 1000;
            var ranges = trackPlayerProgress.ClipRanges.Where(range => range.Size > 0).OrderBy(range => range.Left).ToList();
            var kept = _isTrimKeep || ranges.Count == 0 ? ranges : Complement(ranges, duration);
            EditTask.clip_time_list = kept.Select(range => new ClipInfo { clip_start = range.Left * 1000, clip_duration = range.Size * 1000 }).ToList();
            var task = ConversionTask.Task;
            task.clip_time_list = EditTask.clip_time_list;
            task.crop_rect = EditTask.crop_rect;
            task.aspect_ratio = EditTask.aspect_ratio;
            task.transpose = EditTask.transpose;
            task.hflip = EditTask.hflip;
            task.vflip = EditTask.vflip;
            task.brightness = EditTask.brightness;
            task.contrast = EditTask.contrast;
            task.saturation = EditTask.saturation;
            task.volume = EditTask.volume;
            task.pts_rate = EditTask.pts_rate;
            task.adelay = EditTask.adelay;
            task.sub_info = EditTask.sub_info;
            task.subtitle_stream = EditTask.subtitle_stream;
            ConversionTask.IsTrimKeep = _isTrimKeep;
            ConversionTask.IsCrop = _isCrop;
            ConversionTask.IsCropOriginal = _isCropOriginal;
            ConversionTask.OutProfile = ConversionTask.OutProfile;
        }

        private static List<ClipRange> Complement(IEnumerable<ClipRange> ranges, long duration)
        {
            var result = new List<ClipRange>();
            var start = 0L;
            foreach (var range in ranges.OrderBy(range => range.Left))
            {
                if (range.Left > start) result.Add(new ClipRange { Left = start, Right = range.Left });
                start = Math.Max(start, range.Right);
            }
            if (start < duration) result.Add(new ClipRange { Left = start, Right = duration });
            return result;
        }

        private static double RatioValue(string ratio)
        {
            var parts = ratio.Split(':');
            return double.Parse(parts[0], CultureInfo.InvariantCulture) / double.Parse(parts[1], CultureInfo.InvariantCulture);
        }

        private void btnMin_Click(object sender, EventArgs e)
        {
            WindowState = FormWindowState.Minimized;
        }

        private void picIcon_Click(object sender, EventArgs e)
        {
            if (sender is Control control)
            {
                var point = control.PointToScreen(new Point(control.Left, control.Bottom));
                NativeMethods.SendMessage(new HandleRef(this, Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0, point.X.MakeInt(point.Y));
            }
        }
    }
}
