/*
 * Fills the editor form's controls with images and localized text through two overrides.
 * LoadImages sets the form icon, the window buttons, the player transport, the tab buttons, the
 * per-tab action buttons, the drop-down arrows and the slider thumbs. Every ResImages entry passes
 * through GetScaledImage(true), while Images members are assigned as they are. LoadText builds the
 * window title and sets control captions and tooltips from Languages.Get. Both methods read
 * ConversionTask, so it has to be set before they run for the audio artwork and the file name in
 * the title to appear.
 */
#region Using Directives

using System.Drawing;
using System.IO;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using IconPack = Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack.IconHelper;
using Languages = Zenvitor.VideoConverter.Resources.Languages;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;
using ResImages = Zenvitor.VideoConverter.Resources.Images;

#endregion

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormEditor
    {
        #region Overridden Methods

        /// <summary>
        ///     Load images and initialize components.
        /// </summary>
        protected override void LoadImages()
        {
            // The Icon(Icon, Size) constructor picks the version of the entry assembly's icon
            // closest to the size DpiEx.GetScaledSize derives from 16x16, and ToBitmap turns it
            // into the Bitmap that the PictureBox displays.
            picIcon.Image = new Icon(IconPack.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();

            // Window buttons take one image for each of the normal, hover and pressed states,
            // straight from the Images set without extra scaling.
            btnMin.NormalImage = Images.FormButtonMinimizeNormal;
            btnMin.HoverImage = Images.FormButtonMinimizeHover;
            btnMin.DownImage = Images.FormButtonMinimizeDown;

            // chkMax is a check button: the unchecked set shows the maximize glyphs and the
            // checked set swaps to the restore glyphs, so the icon follows the checked state
            // without any code here.
            chkMax.NormalImage = Images.FormButtonMaximizeNormal;
            chkMax.HoverImage = Images.FormButtonMaximizeHover;
            chkMax.DownImage = Images.FormButtonMaximizeDown;
            chkMax.NormalImageChecked = Images.FormButtonRestoreNormal;
            chkMax.HoverImageChecked = Images.FormButtonRestoreHover;
            chkMax.DownImageChecked = Images.FormButtonRestoreDown;

            btnClose.NormalImage = Images.FormButtonCloseNormal;
            btnClose.HoverImage = Images.FormButtonCloseHover;
            btnClose.DownImage = Images.FormButtonCloseDown;

            // The background always holds the default player frame. The foreground picture is the
            // music artwork only for an audio task and is cleared for a video task or when there
            // is no task. The null test short-circuits, so IsAudio is never read on a missing
            // task.
            picPlayer.BackgroundImage = Images.ConvertButtonPlayerDefault;
            picPlayer.Image = ConversionTask != null && ConversionTask.IsAudio
                ? ResImages.music_pic.GetScaledImage(true)
                : null;

            // Thumb images for sliders are scaled like the button images so the thumb matches the
            // track at the current scaling.
            trackPlayerProgress.ThumbImage = ResImages.control_video_bar.GetScaledImage(true);

            // btnPrevVideo and btnNextVideo take the edit_play_*_file images, while btnPrev and
            // btnNext take the edit_play_*_video images.
            btnPrevVideo.NormalImage = ResImages.edit_play_pre_file.GetScaledImage(true);
            btnPrevVideo.HoverImage = ResImages.edit_play_pre_file_hover.GetScaledImage(true);
            btnPrevVideo.DownImage = ResImages.edit_play_pre_file_down.GetScaledImage(true);

            btnPrev.NormalImage = ResImages.edit_play_pre_video.GetScaledImage(true);
            btnPrev.HoverImage = ResImages.edit_play_pre_video_hover.GetScaledImage(true);
            btnPrev.DownImage = ResImages.edit_play_pre_video_down.GetScaledImage(true);

            btnNext.NormalImage = ResImages.edit_play_next_video.GetScaledImage(true);
            btnNext.HoverImage = ResImages.edit_play_next_video_hover.GetScaledImage(true);
            btnNext.DownImage = ResImages.edit_play_next_video_down.GetScaledImage(true);

            btnNextVideo.NormalImage = ResImages.edit_play_next_file.GetScaledImage(true);
            btnNextVideo.HoverImage = ResImages.edit_play_next_file_hover.GetScaledImage(true);
            btnNextVideo.DownImage = ResImages.edit_play_next_file_down.GetScaledImage(true);

            // Unchecked, the start button shows the play glyphs and checked it shows the stop
            // glyphs; the checked normal and checked pressed states both use edit_play_stop_down.
            chkPlayerStart.NormalImage = ResImages.play_normal.GetScaledImage(true);
            chkPlayerStart.HoverImage = ResImages.play_hover.GetScaledImage(true);
            chkPlayerStart.DownImage = ResImages.play_down.GetScaledImage(true);
            chkPlayerStart.NormalImageChecked = ResImages.edit_play_stop_down.GetScaledImage(true);
            chkPlayerStart.HoverImageChecked = ResImages.edit_play_stop_hover.GetScaledImage(true);
            chkPlayerStart.DownImageChecked = ResImages.edit_play_stop_down.GetScaledImage(true);

            // The volume drop-down button carries a second set of three images that it shows when
            // muted.
            drpbtnPlayerVolume.NormalImage = ResImages.volume_normal.GetScaledImage(true);
            drpbtnPlayerVolume.HoverImage = ResImages.volume_hover.GetScaledImage(true);
            drpbtnPlayerVolume.DownImage = ResImages.volume_down.GetScaledImage(true);
            drpbtnPlayerVolume.NormalImageMuted = ResImages.volume_no_normal.GetScaledImage(true);
            drpbtnPlayerVolume.HoverImageMuted = ResImages.volume_no_hover.GetScaledImage(true);
            drpbtnPlayerVolume.DownImageMuted = ResImages.volume_no_down.GetScaledImage(true);

            // The five tab radio buttons get only a normal and a disabled image each; no hover or
            // pressed images are set for them.
            rdbtnTrim.NormalImage = ResImages.edit_trim.GetScaledImage(true);
            rdbtnTrim.DisableImage = ResImages.edit_trim_disable.GetScaledImage(true);

            rdbtnAdjust.NormalImage = ResImages.edit_adjust.GetScaledImage(true);
            rdbtnAdjust.DisableImage = ResImages.edit_adjust_disable.GetScaledImage(true);

            rdbtnEffect.NormalImage = ResImages.edit_effect.GetScaledImage(true);
            rdbtnEffect.DisableImage = ResImages.edit_effect_disable.GetScaledImage(true);

            rdbtnWatermark.NormalImage = ResImages.edit_watermark.GetScaledImage(true);
            rdbtnWatermark.DisableImage = ResImages.edit_watermark_disable.GetScaledImage(true);

            rdbtnSubtitle.NormalImage = ResImages.edit_subtitle.GetScaledImage(true);
            rdbtnSubtitle.DisableImage = ResImages.edit_subtitle_disable.GetScaledImage(true);

            // All five reset buttons share the same normal and hover pair, so they look the same
            // on every tab.
            btnTrimReset.NormalImage = ResImages.edit_reset.GetScaledImage(true);
            btnTrimReset.HoverImage = ResImages.edit_reset_hover.GetScaledImage(true);

            btnAdjustReset.NormalImage = ResImages.edit_reset.GetScaledImage(true);
            btnAdjustReset.HoverImage = ResImages.edit_reset_hover.GetScaledImage(true);

            btnEffectReset.NormalImage = ResImages.edit_reset.GetScaledImage(true);
            btnEffectReset.HoverImage = ResImages.edit_reset_hover.GetScaledImage(true);

            btnWatermarkReset.NormalImage = ResImages.edit_reset.GetScaledImage(true);
            btnWatermarkReset.HoverImage = ResImages.edit_reset_hover.GetScaledImage(true);

            btnSubtitleReset.NormalImage = ResImages.edit_reset.GetScaledImage(true);
            btnSubtitleReset.HoverImage = ResImages.edit_reset_hover.GetScaledImage(true);

            btnTrimAddTrim.NormalImage = ResImages.edit_add.GetScaledImage(true);
            btnTrimAddTrim.HoverImage = ResImages.edit_add_hover.GetScaledImage(true);
            btnTrimAddTrim.DownImage = ResImages.edit_add_down.GetScaledImage(true);

            // Combo boxes with a drop-down arrow reuse the file-format arrow images from the
            // Images set rather than scaled ResImages entries.
            cmbTrimPreferences.NormalDropDownButtonImage = Images.ConvertButtonFileFormatArrowNormal;
            cmbTrimPreferences.HoverDropDownButtonImage = Images.ConvertButtonFileFormatArrowHover;
            cmbTrimPreferences.DownDropDownButtonImage = Images.ConvertButtonFileFormatArrowDown;

            // Only the checked normal image is set for the trim playback toggle, beside its
            // normal, hover and disabled images.
            chkTrimPlayback.NormalImage = ResImages.edit_play_select.GetScaledImage(true);
            chkTrimPlayback.HoverImage = ResImages.edit_play_select_hover.GetScaledImage(true);
            chkTrimPlayback.DisableImage = ResImages.edit_play_select_disable.GetScaledImage(true);
            chkTrimPlayback.NormalImageChecked = ResImages.edit_stop_select.GetScaledImage(true);

            // The rotate and flip buttons get a single normal image each and no state variants.
            rpbtnAdjustRotateL.NormalImage = ResImages.rotate_left.GetScaledImage(true);
            rpbtnAdjustRotateR.NormalImage = ResImages.rotate_right.GetScaledImage(true);
            rpbtnAdjustFlipH.NormalImage = ResImages.mirror_right.GetScaledImage(true);
            rpbtnAdjustFlipV.NormalImage = ResImages.mirror_down.GetScaledImage(true);

            chkAdjustCrop.NormalImage = ResImages.edit_crop.GetScaledImage(true);
            chkAdjustCrop.HoverImage = ResImages.edit_crop_hover.GetScaledImage(true);
            chkAdjustCrop.DownImage = ResImages.edit_crop_down.GetScaledImage(true);
            // The checked normal image is the pressed image, so the crop toggle keeps looking
            // pressed while crop mode is on.
            chkAdjustCrop.NormalImageChecked = ResImages.edit_crop_down.GetScaledImage(true);

            cmbAdjustAspectRatio.NormalDropDownButtonImage = Images.ConvertButtonFileFormatArrowNormal;
            cmbAdjustAspectRatio.HoverDropDownButtonImage = Images.ConvertButtonFileFormatArrowHover;
            cmbAdjustAspectRatio.DownDropDownButtonImage = Images.ConvertButtonFileFormatArrowDown;

            // All five effect sliders share one thumb image.
            trackEffectSpeed.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
            trackEffectVolume.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
            trackEffectContrast.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
            trackEffectBrightness.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
            trackEffectSaturation.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);

            // The watermark image and text buttons use the folder and font glyphs, which the
            // subtitle file and font buttons below reuse.
            btnWatermarkAddImage.NormalImage = ResImages.edit_wartermark_fold.GetScaledImage(true);
            btnWatermarkAddImage.HoverImage = ResImages.edit_wartermark_fold_hover.GetScaledImage(true);
            btnWatermarkAddImage.DownImage = ResImages.edit_wartermark_fold_down.GetScaledImage(true);

            btnWatermarkAddText.NormalImage = ResImages.edit_wartermark_font.GetScaledImage(true);
            btnWatermarkAddText.HoverImage = ResImages.edit_wartermark_font_hover.GetScaledImage(true);
            btnWatermarkAddText.DownImage = ResImages.edit_wartermark_font_down.GetScaledImage(true);

            btnWatermarkRemove.NormalImage = ResImages.close_normal.GetScaledImage(true);
            rpbtnWatermarkMoveUp.NormalImage = ResImages.arrow_up.GetScaledImage(true);
            rpbtnWatermarkMoveDown.NormalImage = ResImages.arrow_down.GetScaledImage(true);

            trackWatermarkTransparency.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);

            btnSubtitleFileSelect.NormalImage = ResImages.edit_wartermark_fold.GetScaledImage(true);
            btnSubtitleFileSelect.HoverImage = ResImages.edit_wartermark_fold_hover.GetScaledImage(true);
            btnSubtitleFileSelect.DownImage = ResImages.edit_wartermark_fold_down.GetScaledImage(true);

            btnSubtitleFontSelect.NormalImage = ResImages.edit_wartermark_font.GetScaledImage(true);
            btnSubtitleFontSelect.HoverImage = ResImages.edit_wartermark_font_hover.GetScaledImage(true);
            btnSubtitleFontSelect.DownImage = ResImages.edit_wartermark_font_down.GetScaledImage(true);

            // The charset combo takes its images through NormalImage, HoverImage and DownImage,
            // not the drop-down button image properties the other combos use.
            cmbSubtitleCharset.NormalImage = ResImages.subtitle_charset_normal.GetScaledImage(true);
            cmbSubtitleCharset.HoverImage = ResImages.subtitle_charset_hover.GetScaledImage(true);
            cmbSubtitleCharset.DownImage = ResImages.subtitle_charset_down.GetScaledImage(true);

            cmbSubtitleStyle.NormalDropDownButtonImage = Images.ConvertButtonFileFormatArrowNormal;
            cmbSubtitleStyle.HoverDropDownButtonImage = Images.ConvertButtonFileFormatArrowHover;
            cmbSubtitleStyle.DownDropDownButtonImage = Images.ConvertButtonFileFormatArrowDown;

            // The subtitle transparency and position sliders reuse the effect thumb image.
            trackSubtitleTransparency.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
            trackSubtitlePosition.ThumbImage = ResImages.edit_effect_control.GetScaledImage(true);
        }

        /// <summary>
        ///     Load text and initialize components.
        /// </summary>
        protected override void LoadText()
        {
            // The inner task is read only when ConversionTask exists, so the title code below
            // never dereferences null.
            var convertTask = ConversionTask == null ? null : ConversionTask.Task;

            Text = Languages.Get("edit", false) + (ConversionTask == null || convertTask == null
                       ? string.Empty
                       : " - " + Path.GetFileName(convertTask.in_file));

            // Like its images, chkMax has a separate tooltip for the checked state, so the hint
            // switches from maximize to restore together with the glyph.
            btnMin.TooltipText = Languages.Get("main_tip_min", false);
            chkMax.TooltipText = Languages.Get("main_tip_max", false);
            chkMax.TooltipTextChecked = Languages.Get("main_tip_restore", false);
            btnClose.TooltipText = Languages.Get("main_tip_close", false);

            // Every string in this method comes from Languages.Get with false as its second
            // argument.
            btnOK.Text = Languages.Get("ok", false);
            btnCancel.Text = Languages.Get("cancel", false);

            // Player Controls
            btnPrev.TooltipText = Languages.Get("fast_backward", false);
            // The play and pause tooltips swap with the checked state, matching the play and stop
            // images set in LoadImages.
            chkPlayerStart.TooltipText = Languages.Get("play", false);
            chkPlayerStart.TooltipTextChecked = Languages.Get("pause", false);
            btnNext.TooltipText = Languages.Get("fast_forward", false);

            // The tab buttons carry only tooltips, with no caption text.
            rdbtnTrim.TooltipText = Languages.Get("trim", false);
            rdbtnAdjust.TooltipText = Languages.Get("adjust", false);
            rdbtnEffect.TooltipText = Languages.Get("effect", false);
            rdbtnWatermark.TooltipText = Languages.Get("watermark", false);
            rdbtnSubtitle.TooltipText = Languages.Get("subtitle", false);

            // Trim, Adjust, Effect, Watermark, Subtitle
            btnTrimReset.Text = btnAdjustReset.Text = btnEffectReset.Text = btnWatermarkReset.Text
                = btnSubtitleReset.Text = Languages.Get("reset", false);

            // Trim
            btnTrimAddTrim.Text = Languages.Get("add_trim_marker", false);
            // Field labels get a colon added after the localized string, so the translations
            // themselves hold no punctuation.
            lblTrimStart.Text = Languages.Get("start_time", false) + ":";
            lblTrimStop.Text = Languages.Get("end_time", false) + ":";
            // The trim playback toggle reuses the shared pause string for its checked state.
            chkTrimPlayback.TooltipText = Languages.Get("play_section", false);
            chkTrimPlayback.TooltipTextChecked = Languages.Get("pause", false);
            lblTrimPreferences.Text = Languages.Get("preferences", false) + ":";

            // Adjust
            rpbtnAdjustRotateL.TooltipText = Languages.Get("rotate_left", false);
            // The rotate and flip buttons show only images, so their meaning is given through
            // tooltips.
            rpbtnAdjustRotateR.TooltipText = Languages.Get("rotate_right", false);
            rpbtnAdjustFlipH.TooltipText = Languages.Get("flip_horizontal", false);
            rpbtnAdjustFlipV.TooltipText = Languages.Get("flip_vertical", false);
            chkAdjustCrop.Text = Languages.Get("crop", false);
            lblAdjustCropLocation.Text = Languages.Get("location", false) + ":";
            lblAdjustCropSize.Text = Languages.Get("size", false) + ":";
            // The crop panel's own reset and OK buttons reuse the generic reset and ok strings.
            btnAdjustCropReset.Text = Languages.Get("reset", false);
            btnAdjustCropOK.Text = Languages.Get("ok", false);
            lblAdjustAspectRatio.Text = Languages.Get("aspect_ratio", false) + ":";
            lblAdjustSynchronize.Text = Languages.Get("synchronize", false) + ":";

            // Effect
            lblEffectSpeed.Text = Languages.Get("media_speed", false);
            // The effect slider labels get no trailing colon, unlike the field labels in the trim
            // and adjust panels.
            lblEffectVolume.Text = Languages.Get("volume", false);
            lblEffectContrast.Text = Languages.Get("contrast", false);
            lblEffectBrightness.Text = Languages.Get("brightness", false);
            lblEffectSaturation.Text = Languages.Get("saturation", false);

            // Watermark
            btnWatermarkAddImage.TooltipText = Languages.Get("watermark_add_image", false);
            // The watermark list buttons show only images and explain their actions through
            // tooltips.
            btnWatermarkAddText.TooltipText = Languages.Get("watermark_add_text", false);
            btnWatermarkRemove.TooltipText = Languages.Get("remove_selected", false);
            rpbtnWatermarkMoveUp.TooltipText = Languages.Get("watermark_move_up", false);
            rpbtnWatermarkMoveDown.TooltipText = Languages.Get("watermark_move_down", false);
            lblWatermarkLocation.Text = Languages.Get("location", false) + ":";
            lblWatermarkSize.Text = Languages.Get("size", false) + ":";
            lblWatermarkTransparency.Text = Languages.Get("transparency", false);

            // Subtitle
            lblSubtitle.Text = Languages.Get("subtitle", false);
            // Subtitle labels follow the effect style and get no trailing colon.
            lblSubtitleSearch.Text = Languages.Get("search", false);
            lblSubtitleStyle.Text = Languages.Get("subtitle_style", false);
            lblSubtitleTransparency.Text = Languages.Get("transparency", false);
            lblSubtitlePosition.Text = Languages.Get("position", false);
            btnSubtitleFileSelect.TooltipText = Languages.Get("add_subtitle_file", false);
            btnSubtitleFontSelect.TooltipText = Languages.Get("subtitle_select_font", false);
            cmbSubtitleCharset.TooltipText = Languages.Get("subtitle_select_charset", false);
            btnSubtitleSearch.Text = Languages.Get("search_subtitle", false);
            // The style combo starts out showing the localized none string as its text.
            cmbSubtitleStyle.Text = Languages.Get("none", false);
            // Each subtitle position radio button is captioned with its own localized position
            // string.
            rdbtnSubtitlePositionTop.Text = Languages.Get("top_position", false);
            rdbtnSubtitlePositionMiddle.Text = Languages.Get("middle_position", false);
            rdbtnSubtitlePositionBottom.Text = Languages.Get("bottom_position", false);
        }

        #endregion
    }
}
