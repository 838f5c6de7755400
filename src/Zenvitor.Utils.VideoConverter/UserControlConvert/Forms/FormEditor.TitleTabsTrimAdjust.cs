/*
 * Runs the editor dialog's title-bar buttons, the tab strip, and the Trim and Adjust panels, all
 * working on the edited copy EditTask. Each Reset button reloads its panel and then calls
 * RefreshPlayer so the preview matches. Trim code adds clip ranges into free space on
 * trackPlayerProgress, and trim playback watches player progress to seek over the segments that
 * are skipped. Rotate and flip buttons change EditTask's transpose and flip fields. Crop mode
 * opens a capture mask over the player and stores the output settings in the mask's Tag. It resets
 * EditTask to the raw source while the mask is open, then restores those settings and writes the
 * chosen rectangle into crop_rect when crop is turned off.
 */
#region

using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.Utilities;

#endregion

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormEditor : Zenvitor.Utils.VideoConverter.Controls.Forms.Base.FormBase
    {
        #region EditForm Title

        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            // Unchecking returns the window to Normal, so the checkbox always mirrors the maximize
            // state.
            WindowState
                = ((ImageCheckBox) sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Only this button returns OK; the close and cancel buttons both return Cancel.
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        #endregion

        #region rpbtnTabsNameに共通のPaintと値変更

        /// <summary>
        /// Shared by all tab radio buttons. It draws a thin border, and for the checked tab it
        /// grows the rectangle 20 pixels past the top and bottom so only the side lines stay
        /// visible. It then paints a scaled 2-pixel accent strip along the top: opaque when
        /// checked, alpha 128 on hover, and nothing otherwise.
        /// </summary>
        private void rdbtnTabs_Paint(object sender, PaintEventArgs e)
        {
            var rdbtn = sender as ImageRadioButton;
            if (rdbtn != null)
            {
                var rdbtnSize = rdbtn.ClientRectangle;
                var g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    // Used only when DPI scaling is active; it shifts pixel centres by half a
                    // pixel for the scaled line widths.
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }

                // A pressed button is drawn the same as a checked one, and hover styling only
                // applies to an unchecked button.
                var isChecked = rdbtn.IsDown || rdbtn.Checked;
                var isHover = !isChecked && rdbtn.IsHover;
                var isNone = !isChecked && !isHover;
                using (
                    var p = new Pen(Color.FromArgb(72, 84, 100), DpiEx.GetScaledValue(0.5f, DpiEx.ScaleXY.X)))
                {
                    var rdbtnSizeSmall = rdbtnSize;
                    if (isChecked)
                    {
                        // Inflate(0, 20) moves the top up by 20 and adds 40 to the height, pushing
                        // the top and bottom edges outside the client area.
                        rdbtnSizeSmall.Inflate(0, 20);
                    }
                    g.DrawRectangle(p, rdbtnSizeSmall);
                }

                if (!isNone)
                {
                    using (
                        var brush = new SolidBrush(Color.FromArgb(isChecked ? 255 : 128, 28, 163, 233))
                        )
                    {
                        g.FillRectangle(brush,
                            new Rectangle(rdbtnSize.Location, new Size(rdbtnSize.Width,
                                DpiEx.GetScaledValue(2, DpiEx.ScaleXY.Y))));
                    }
                }
            }
        }

        /// <summary>
        /// Tag holds the key of the tab page to show. IndexOfKey returns -1 when no page has that
        /// key, and the TabCount &gt; 0 guard keeps the upper bound TabCount - 1 from being
        /// negative.
        /// </summary>
        private void rdbtnTabs_CheckedChanged(object sender, EventArgs e)
        {
            var rdbtn = sender as ImageRadioButton;
            if (rdbtn != null && rdbtn.Checked && tabControl.TabCount > 0)
            {
                tabControl.SelectedIndex
                    = tabControl.TabPages.IndexOfKey(Convert.ToString(rdbtn.Tag)).Clamp(0, tabControl.TabCount - 1);
            }
        }

        #endregion

        #region btnTrimReset

        private void btnTrimReset_Click(object sender, EventArgs e)
        {
            LoadTrim();

            RefreshPlayer();
        }

        #endregion

        #region AdjustReset

        /// <summary>
        /// Reloads the Adjust controls, then copies the crop, output size, aspect ratio, transpose
        /// and flip fields back from ConversionTask.Task, discarding every geometry edit made in
        /// this dialog.
        /// </summary>
        private void btnAdjustReset_Click(object sender, EventArgs e)
        {
            LoadAdjust();

            var copySource = ConversionTask.Task;
            EditTask.crop_rect = copySource.crop_rect;
            EditTask.out_reso_w = copySource.out_reso_w;
            EditTask.out_reso_h = copySource.out_reso_h;
            EditTask.aspect_ratio = copySource.aspect_ratio;
            EditTask.transpose = copySource.transpose;
            EditTask.hflip = copySource.hflip;
            EditTask.vflip = copySource.vflip;

            // Raises the X box's value-changed notification once after the copy, so its handlers
            // run against the restored fields.
            udAdjustTargetX.OnValueChanged();

            RefreshPlayer();
        }

        #endregion

        #region btnEffectReset

        private void btnEffectReset_Click(object sender, EventArgs e)
        {
            LoadEffect();

            RefreshPlayer();
        }

        #endregion

        #region btnWatermarkReset

        private void btnWatermarkReset_Click(object sender, EventArgs e)
        {
            LoadWatermark();

            RefreshPlayer();
        }

        #endregion

        #region btnSubtitleReset

        private void btnSubtitleReset_Click(object sender, EventArgs e)
        {
            LoadSubtitle();

            RefreshPlayer();
        }

        #endregion

        #region btnTrimAddTrim

        /// <summary>
        /// Looks for free space at or after the slider position for a new range, one sixth of the
        /// bar long. Example: bar 0..600000 on a 600 px slider gives widthTicks 10000 and length
        /// 100000. With one range [100000, 200000] and the cursor at 150000, the new range is
        /// [200001, 300001].
        /// </summary>
        private void btnTrimAddTrim_Click(object sender, EventArgs e)
        {
            var trackBar = trackPlayerProgress;

            long curBegin = trackBar.Value;
            var maxValue = trackBar.MaxValue;
            var barLengthTimeSpan = trackBar.MaxValue - trackBar.MinValue;

            const int width = 10; // 通常マウス横移動で 5 の差が発生する
            // Converts 10 pixels of slider width into bar units; a gap no wider than this is
            // rejected.
            var widthTicks = width * barLengthTimeSpan / trackBar.SliderRectangle.Width;
            var defaultDuration = barLengthTimeSpan/6;
            var stop = false;
            var locBegin = 0L;
            var locEnd = 0L;
            while (!stop)
            {
                // FirstOrDefault returns 0 when nothing matches, so 0 below means "no edge after
                // curBegin". Both searches take the first match in list order.
                var nextRight
                    = trackBar.ClipRanges.Count > 0
                        ? trackBar.ClipRanges.Select(range => range.Right)
                            .FirstOrDefault(right => right > curBegin)
                        : 0L;
                var nextLeft
                    = trackBar.ClipRanges.Count > 0
                        ? trackBar.ClipRanges.Select(range => range.Left)
                            .FirstOrDefault(left => left > curBegin)
                        : 0L;

                // If the next left edge comes before the next right edge, or no range lies ahead,
                // curBegin is in a gap and the range starts there. Otherwise curBegin is inside a
                // range, and the new range starts one unit after that range's right edge.
                locBegin = nextRight > nextLeft && nextLeft != 0L || nextRight == 0L && nextLeft == 0L
                    ? curBegin
                    : nextRight + 1L;
                // The end stops one unit before the next range or the bar maximum, so the new
                // range never touches its neighbour.
                locEnd = Math.Min(locBegin + defaultDuration, (nextLeft != 0L ? nextLeft : maxValue) - 1L);
                if (locEnd - locBegin > widthTicks)
                {
                    stop = true;
                }
                else
                {
                    // No later range exists to jump past, so the search ends and nothing is added.
                    if (nextLeft == 0)
                        break;
                    curBegin = nextLeft;
                }
            }

            if (stop)
            {
                // The trim start and stop boxes have their change handlers suspended while the
                // selected range is added, and resumed afterwards.
                udtimeTrimStart.SuspendValueChanged();
                udtimeTrimStop.SuspendValueChanged();
                trackBar.ClipRanges.Add(new ClipRange
                {
                    Left = locBegin,
                    Right = locEnd,
                    Selected = true
                });

                udtimeTrimStart.ResumeValueChanged();
                udtimeTrimStop.ResumeValueChanged();
            }
        }

        #endregion

        #region chkTrimPlayback

        /// <summary>
        /// When checked, the handler subscribes to progress events before starting play. When
        /// unchecked, it stops play before unsubscribing. The Tag is reset to -2 both times, the
        /// same marker the progress handler uses when no range applies.
        /// </summary>
        private void chkTrimPlayback_CheckedChanged(object sender, EventArgs e)
        {
            var checkBox = sender as ImageCheckBox;
            if (checkBox != null)
            {
                var video = PlayerService.GetVideoPlayClass(picPlayer);
                if (video != null)
                {
                    if (checkBox.Checked)
                    {
                        checkBox.Tag = -2;
                        video.VideoPlayProgressEvent += VideoPlayClassOnPlaybackVideoPlayProgressEvent;
                        PlayerService.SetPlay(picPlayer, true);
                    }
                    else
                    {
                        PlayerService.SetPlay(picPlayer, false);
                        video.VideoPlayProgressEvent -= VideoPlayClassOnPlaybackVideoPlayProgressEvent;
                        checkBox.Tag = -2;
                    }
                }
            }
        }

        /// <summary>
        /// Converts the play position to milliseconds and builds a sorted array of 0, every range
        /// edge, and that position. The position's index parity tells whether it sits in a gap
        /// (odd) or inside a range (even, from 2 up). With IsTrimKeep gaps are skipped; otherwise
        /// ranges are skipped.
        /// </summary>
        private void VideoPlayClassOnPlaybackVideoPlayProgressEvent(Progress_EventData data, EventArgs eventArgs)
        {
            var video = PlayerService.GetVideoPlayClass(picPlayer);
            if (video != null)
            {
                if (!data.currentTime.ApproxEquals(0) &&
                    !data.duration.ApproxEquals(0))
                {
                    var milliseconds
                        = TimeSpan.FromSeconds(data.currentTime).Ticks/TimeSpan.TicksPerMillisecond;
                    long[] rangesLocations
                        = trackPlayerProgress.ClipRanges.Aggregate(Enumerable.Repeat(milliseconds, 1),
                            (result, range) =>
                                result.Concat(new[] {range.Left, range.Right})).StartWith(0L).OrderBy(o => o).ToArray();

                    // IndexOf returns the first occurrence, so a position exactly on an edge takes
                    // the lower index.
                    var curIndex = Array.IndexOf(rangesLocations, milliseconds);
                    if (curIndex >= 0 && curIndex%2 == (ConversionTask.IsTrimKeep ? 1 : 0))
                    {
                        // The seek target is the next edge after the position. If the position is
                        // the last entry, the target wraps to 0, so playback restarts from the
                        // beginning.
                        var locStart = curIndex + 1 < rangesLocations.Length ? curIndex + 1 : 0;
                        var locNext = rangesLocations[locStart];
                        // Index of the range that contains the seek target; the Tag below receives
                        // it.
                        var rangeIndex
                            = trackPlayerProgress.ClipRanges.IndexOf(trackPlayerProgress
                                .ClipRanges
                                .FirstOrDefault(range => range.Left <= locNext && locNext < range.Right));
                        if (trackPlayerProgress.ClipRanges.Count > 0 && data.duration > 0)
                        {
                            chkTrimPlayback.Tag = rangeIndex;
                            // Seeks only backward or more than 5 seconds ahead. Example, keep mode
                            // with range [10000, 20000]: at 3000 the target 10000 is 7000 ahead,
                            // so it seeks. At 6000 it is only 4000 ahead, so playback runs on. At
                            // 25000 the target wraps to 0.
                            if (locNext < milliseconds || locNext - milliseconds > 5000 /* over 5 sec */)
                            {
                                // Seek_Bar takes a fraction of the full duration, so both times
                                // are converted to ticks before dividing.
                                video.Seek_Bar(TimeSpan.FromMilliseconds(locNext).Ticks/
                                               (double) TimeSpan.FromSeconds(data.duration).Ticks);
                                Debug.WriteLine($"seek -> ({data.currentTime}->{locNext})");
                            }
                        }
                    }
                    else if (curIndex < 0)
                    {
                        //重複しないので条件内で条にずっと更新している
                        chkTrimPlayback.Tag = -2;
                    }
                }
            }
        }

        #endregion

        #region UpDownAdjustTarget

        /// <summary>
        /// Rounds a crop rectangle to whole pixels and loads it into the X/Y/W/H boxes. An empty
        /// rectangle means the full frame. Each maximum keeps the crop inside the source: for
        /// 1920x1080 and (100, 50, 800, 600), the maxima are X 1120, Y 480, W 1820 and H 1030.
        /// </summary>
        private void SetUpDownAdjustTargets(RectangleF targetRectangle, Size originalSize)
        {
            //データが空の場合は原寸で指定
            if (targetRectangle.IsEmpty)
            {
                targetRectangle = new RectangleF(PointF.Empty, originalSize);
            }
            var x = (long) Math.Round(targetRectangle.X);
            var y = (long) Math.Round(targetRectangle.Y);
            var width = (long) Math.Round(targetRectangle.Width);
            var height = (long) Math.Round(targetRectangle.Height);

            // Handlers stay suspended while maxima and values change, so they never see a
            // half-updated combination.
            udAdjustTargetX.SuspendValueChanged();
            udAdjustTargetY.SuspendValueChanged();
            udAdjustTargetW.SuspendValueChanged();
            udAdjustTargetH.SuspendValueChanged();

            udAdjustTargetX.MaxValue = originalSize.Width - width;
            udAdjustTargetY.MaxValue = originalSize.Height - height;
            udAdjustTargetW.MaxValue = originalSize.Width - x;
            udAdjustTargetH.MaxValue = originalSize.Height - y;

            udAdjustTargetX.Value = x;
            udAdjustTargetY.Value = y;
            udAdjustTargetW.Value = width;
            udAdjustTargetH.Value = height;

            udAdjustTargetX.ResumeValueChanged();
            udAdjustTargetY.ResumeValueChanged();
            udAdjustTargetW.ResumeValueChanged();
            udAdjustTargetH.ResumeValueChanged();

            // Repaints the crop host panel with the new values.
            pnlHostAdjustCrop.Refresh();
        }

        #endregion

        #region Rotate / Flip click

        /// <summary>
        /// Unchecking crop first restores the settings saved in the mask's Tag, which would
        /// otherwise overwrite this rotation. The code treats transpose 0..3 as a cycle where +1
        /// and +3 are opposite steps. When exactly one flip is on, the steps swap because mirroring
        /// reverses the turn direction: transpose 0 gives 3 unflipped but 1 with only hflip. A
        /// value IsClamp(0, 3) rejects restarts at 1 or 3.
        /// </summary>
        private void rpbtnAdjustRotateL_Click(object sender, EventArgs e)
        {
            chkAdjustCrop.Checked = false;
            if (EditTask.hflip != EditTask.vflip)
                EditTask.transpose = EditTask.transpose.IsClamp(0, 3) ? (EditTask.transpose + 1)%4 : 1;
            else
                EditTask.transpose = EditTask.transpose.IsClamp(0, 3) ? (EditTask.transpose + 3)%4 : 3;
            RefreshPlayer();
        }

        /// <summary>
        /// Mirror of the left rotation with the steps swapped: from 0, no flips give 1 and a single
        /// flip gives 3.
        /// </summary>
        private void rpbtnAdjustRotateR_Click(object sender, EventArgs e)
        {
            chkAdjustCrop.Checked = false;
            if (EditTask.hflip != EditTask.vflip)
                EditTask.transpose = EditTask.transpose.IsClamp(0, 3) ? (EditTask.transpose + 3)%4 : 3;
            else
                EditTask.transpose = EditTask.transpose.IsClamp(0, 3) ? (EditTask.transpose + 1)%4 : 1;
            RefreshPlayer();
        }

        private void rpbtnAdjustFlipH_Click(object sender, EventArgs e)
        {
            // As with rotation, crop is closed before toggling the flip so the restored mask
            // settings do not undo it.
            chkAdjustCrop.Checked = false;
            EditTask.hflip = !EditTask.hflip;
            RefreshPlayer();
        }

        private void rpbtnAdjustFlipV_Click(object sender, EventArgs e)
        {
            chkAdjustCrop.Checked = false;
            EditTask.vflip = !EditTask.vflip;
            RefreshPlayer();
        }

        #endregion

        #region Crop check changed

        /// <summary>
        /// Turning crop on opens a capture mask over the player. It saves the current output size,
        /// aspect ratio, transpose and flips in an anonymous Tag, then resets EditTask to the
        /// unrotated source size so the user selects on the raw frame. Turning it off restores
        /// those values, stores the rounded selection as crop_rect, and closes the mask.
        /// </summary>
        private void chkAdjustCrop_CheckedChanged(object sender, EventArgs e)
        {
            var checkBox = sender as ImageCheckBox;
            if (checkBox != null)
            {
                // In the designer the else branch runs, and it finds no mask in the Tag.
                if (checkBox.Checked && !InDesigner)
                {
                    var mask
                        = new FormPlayerCaptureMask(picPlayer)
                        {
                            Enabled = true,
                            Tag = new
                            {
                                OW = EditTask.out_reso_w, OH = EditTask.out_reso_h, AR = EditTask.aspect_ratio,
                                TR = EditTask.transpose, HF = EditTask.hflip, VF = EditTask.vflip
                            },
                            SourceOriginalSize = new Size(EditTask.in_reso_w, EditTask.in_reso_h)
                        };
                    if (!EditTask.crop_rect.IsEmpty)
                    {
                        mask.InitialTargetRectangle = EditTask.crop_rect;
                    }
                    // The mask can raise rectangle changes off the UI thread, so the box update is
                    // marshalled through InvokeIfRequired.
                    mask.TargetRectangleChanged += (o, args)
                        => this.InvokeIfRequired(new Action<RectangleF, Size>(SetUpDownAdjustTargets), args.NewData,
                            mask.SourceOriginalSize);
                    // The X/Y/W/H boxes have their change handlers suspended while a drag is in
                    // progress and resumed when it stops.
                    mask.DraggingStart += (o, args) =>
                    {
                        udAdjustTargetX.SuspendValueChanged();
                        udAdjustTargetY.SuspendValueChanged();
                        udAdjustTargetW.SuspendValueChanged();
                        udAdjustTargetH.SuspendValueChanged();
                    };
                    mask.DraggingStop += (o, args) =>
                    {
                        udAdjustTargetX.ResumeValueChanged();
                        udAdjustTargetY.ResumeValueChanged();
                        udAdjustTargetW.ResumeValueChanged();
                        udAdjustTargetH.ResumeValueChanged();
                    };

                    EditTask.crop_rect = Rectangle.Empty;
                    EditTask.out_reso_w = EditTask.in_reso_w;
                    EditTask.out_reso_h = EditTask.in_reso_h;
                    EditTask.aspect_ratio = null;
                    EditTask.transpose = 0;
                    EditTask.hflip = false;
                    EditTask.vflip = false;
                    mask.Show();
                    // The open mask is kept in the checkbox Tag so the unchecking branch can read
                    // its saved settings and rectangle.
                    checkBox.Tag = mask;
                }
                else
                {
                    var mask = checkBox.Tag as FormPlayerCaptureMask;
                    if (mask != null)
                    {
                        // The Tag is an anonymous type, so dynamic is used to read its members
                        // back.
                        dynamic maskTag = mask.Tag;

                        if (maskTag != null)
                        {
                            //ここを記載しないとCalcurateが回らない。 TargetRectangle が実際のソースネイティブのサイズになってしまう
                            EditTask.out_reso_w = maskTag.OW;
                            EditTask.out_reso_h = maskTag.OH;
                            EditTask.aspect_ratio = maskTag.AR;
                            EditTask.transpose = maskTag.TR;
                            EditTask.hflip = maskTag.HF;
                            EditTask.vflip = maskTag.VF;
                        }

                        // Rectangle.Round rounds each float coordinate to the nearest integer.
                        EditTask.crop_rect = Rectangle.Round(mask.TargetRectangle);

                        mask.Close();
                        checkBox.Tag = null;

                        // Re-raises the aspect-ratio selection with the same old and new item, so
                        // its handler runs again against the restored output settings.
                        cmbAdjustAspectRatio.OnSelectedItemChanged(
                            DataChangedEventArgs.Create(cmbAdjustAspectRatio.SelectedItem,
                                cmbAdjustAspectRatio.SelectedItem));
                    }
                }

                // Runs in both branches, so the preview switches between the raw frame and the
                // adjusted output.
                RefreshPlayer();
            }
        }

        #endregion
    }
}
