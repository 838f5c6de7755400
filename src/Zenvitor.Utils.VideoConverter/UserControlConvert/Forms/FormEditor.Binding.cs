/*
 * Wires up the editor form's controls. Each slider's thumb and width are first scaled through
 * DpiEx, and then controls are linked to one another by data bindings and event handlers. The trim
 * time pickers follow the progress bar's clip range in both directions: bindings push the bar's
 * limits and values into the pickers, and ValueChanged handlers write picker edits back unless
 * _suppressTrimUpDownValueChanged is set. Effect sliders share their values with numeric boxes,
 * with speed converted between a multiplier and a slider integer. Subtitle controls are enabled
 * only while the subtitle path text names an existing file.
 */
using System;
using System.ComponentModel;
using System.Drawing.Drawing2D;
using System.IO;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Timers;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Containers;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.Utilities;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    partial class FormEditor : FormBase
    {
        /// <summary>
        /// Do control binding things, inclouding scaling if needed.
        /// </summary>
        private void BindingControlData()
        {
            #region player operation
            // Every slider below gets the same base values of a 10 by 10 thumb and a width of 3,
            // passed through DpiEx, so a change to the slider look must be repeated in each block.
            trackPlayerProgress.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackPlayerProgress.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackPlayerProgress.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            #endregion
            #region channels adjustment
            trackEffectSpeed.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackEffectSpeed.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectSpeed.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectVolume.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackEffectVolume.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectVolume.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectContrast.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackEffectContrast.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectContrast.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectBrightness.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackEffectBrightness.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectBrightness.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectSaturation.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackEffectSaturation.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackEffectSaturation.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            #endregion
            #region watermark
            trackWatermarkTransparency.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackWatermarkTransparency.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackWatermarkTransparency.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            #endregion
            #region text subtitle
            trackSubtitleTransparency.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackSubtitleTransparency.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackSubtitleTransparency.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackSubtitlePosition.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackSubtitlePosition.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackSubtitlePosition.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            pnlHostSubtitleFile.Margin = new Padding(1, 1, 0, 1);
            #endregion

            // The binding source and the PositionChanged handler share
            // ConversionTask.WatermarksSource, so a change of the current watermark reaches
            // WatermarksSourceOnPositionChanged.
            formEditorWatermarkBindingSource.DataSource = ConversionTask.WatermarksSource;
            ConversionTask.WatermarksSource.PositionChanged += WatermarksSourceOnPositionChanged;

            WindowStateChanged += (sender, args) =>
            {
                // A minimized state is ignored, so chkMax keeps showing whether the window was
                // maximized before it was minimized.
                if (args.NewData != FormWindowState.Minimized)
                {
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
                }
            };

            // The progress bar shows clip ranges only while the trim tab is visible.
            tpTrim.VisibleChanged += (sender, args) => trackPlayerProgress.EnableClipRanges = ((Control)sender).Visible;
            // Format turns the ClipRanges list into a bool. A null list or an empty one counts as
            // 0 and disables the picker, while one or more ranges enables it.
            udtimeTrimStart.AddDataBinding(picker => picker.Enabled, trackPlayerProgress, trackBar => trackBar.ClipRanges).Format += (sender, args) => args.Value = (((args.Value as BindingList<ClipRange>)?.Count ?? 0) > 0);
            udtimeTrimStop.AddDataBinding(picker => picker.Enabled, trackPlayerProgress, trackBar => trackBar.ClipRanges).Format += (sender, args) => args.Value = (((args.Value as BindingList<ClipRange>)?.Count ?? 0) > 0);
            // Each picker's bounds follow the bar's low and high clip limits, so a picker can't
            // leave the range the bar allows.
            udtimeTrimStart.AddDataBinding(picker => picker.MinValue, trackPlayerProgress, trackBar => trackBar.MinClipRangeLow);
            udtimeTrimStart.AddDataBinding(picker => picker.MaxValue, trackPlayerProgress, trackBar => trackBar.MaxClipRangeLow);
            udtimeTrimStop.AddDataBinding(picker => picker.MinValue, trackPlayerProgress, trackBar => trackBar.MinClipRangeHigh);
            udtimeTrimStop.AddDataBinding(picker => picker.MaxValue, trackPlayerProgress, trackBar => trackBar.MaxClipRangeHigh);
            udtimeTrimStart.AddDataBinding(picker => picker.Value, trackPlayerProgress, trackBar => trackBar.ClipRangeLow);
            udtimeTrimStop.AddDataBinding(picker => picker.Value, trackPlayerProgress, trackBar => trackBar.ClipRangeHigh);
            // Picker edits are written back to the bar after LoDWord takes their low 32 bits.
            // While _suppressTrimUpDownValueChanged is set, the write-back is skipped, so updates
            // made by the code itself don't loop back into the bar.
            udtimeTrimStart.ValueChanged += (sender, args) => { if (!_suppressTrimUpDownValueChanged) trackPlayerProgress.ClipRangeLow = args.NewData.LoDWord(); };
            udtimeTrimStop.ValueChanged += (sender, args) => { if (!_suppressTrimUpDownValueChanged) trackPlayerProgress.ClipRangeHigh = args.NewData.LoDWord(); };
            // Index 1 selects removing sections. Every other index, including -1 when nothing is
            // selected, keeps sections, and the choice is stored in both the bar and _isTrimKeep.
            cmbTrimPreferences.SelectedIndexChanged += (sender, args) => trackPlayerProgress.IsKeepSections = _isTrimKeep = args.NewData != 1;

            // Leaving the adjust tab unchecks crop, and the binding below then hides the crop
            // panel.
            tpAdjust.VisibleChanged += (sender, args) => { if (!((Control)sender).Visible) chkAdjustCrop.Checked = false; };
            pnlHostAdjustCrop.AddDataBinding(bar => bar.Visible, chkAdjustCrop, ud => ud.Checked, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            var speedBinding = trackEffectSpeed.AddDataBinding(bar => bar.Value, uddoubleEffectSpeed, ud => ud.Value, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            // The multiplier is mapped to a slider integer with twice the resolution below 1. For
            // example, 1.5 gives (0.5)×2000 = 1000, 2 gives 2000, and 0.5 gives (−0.5)×4000 =
            // −2000.
            speedBinding.Format += (sender, args) => args.Value = Convert.ToInt32((Convert.ToDouble(args.Value) - 1) * (Convert.ToDouble(args.Value) >= 1 ? 2000 : 4000));
            // Parse reverses Format. For example, 1000 gives 1 + 1000/2000 = 1.5, and −2000 gives
            // 1 + (−2000)/4000 = 0.5. The divisors are doubles, so fractional multipliers survive.
            speedBinding.Parse += (sender, args) => args.Value = 1 + Convert.ToInt32(args.Value) / (Convert.ToInt32(args.Value) >= 0 ? 2000d : 4000d);
            // Volume, contrast, brightness and saturation have no Format or Parse, so the slider
            // and its numeric box use the same numeric scale. OnPropertyChanged pushes each change
            // to the other side at once.
            trackEffectVolume.AddDataBinding(bar => bar.Value, udlongEffectVolume, ud => ud.Value, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            trackEffectContrast.AddDataBinding(bar => bar.Value, udlongEffectContrast, ud => ud.Value, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            trackEffectBrightness.AddDataBinding(bar => bar.Value, udlongEffectBrightness, ud => ud.Value, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            trackEffectSaturation.AddDataBinding(bar => bar.Value, udlongEffectSaturation, ud => ud.Value, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);

            // Watermark editing on the player picture is switched on while the watermark tab is
            // visible and off when it is hidden.
            tpWatermark.VisibleChanged += (sender, args) => PlayerService.EditWatermarks(picPlayer, ((Control)sender).Visible);

            // Each of these bindings is re-checked whenever the subtitle path text changes.
            // Convert.ToString turns null into an empty string, and File.Exists returns false for
            // an empty path, so a blank box disables the control.
            btnSubtitleFontSelect.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
            cmbSubtitleCharset.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
            cmbSubtitleStyle.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
            trackSubtitleTransparency.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
            trackSubtitlePosition.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
            pnlHostSubtitlePosition.AddDataBinding(control => control.Enabled, txtSubtitleFile, control => control.Text).Format += (sender, args) => args.Value = File.Exists(Convert.ToString(args.Value));
        }
    }
}
