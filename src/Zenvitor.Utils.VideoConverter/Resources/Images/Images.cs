/*
 * Holds one shared Image for each skinned UI element and state, loaded from one of two resource
 * sets depending on whether DPI scaling is active. The static constructor calls Refresh before any
 * property is first read. Refresh runs RefreshLarge when DpiEx.Scaled is true and RefreshNormal
 * otherwise, then runs RefreshCommon. The two set-specific methods assign the same properties from
 * parallel resource members, where the large members carry a 2x or x2 suffix, so callers read the
 * same property names at either scale. Properties have private setters, so only a call to Refresh
 * changes what they return.
 */
using System.Drawing;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Resources.VDC;

namespace Zenvitor.Utils.VideoConverter.Resources.Images
{
	/// <summary>
	/// A static class, so it has no instances and one set of values for the whole process. To add
	/// an image, declare a property here and assign it in both RefreshLarge and RefreshNormal. If
	/// it is assigned in only one of them, it is null at the other scale on first load, because
	/// static reference properties start as null. After a later Refresh that switches scale, it
	/// still holds the image from the previous scale.
	/// </summary>
	internal static class Images
	{
		/// <summary>
		/// Each property is read-only from outside because its setter is private. A consumer that
		/// copies the Image into a control keeps that reference, so calling Refresh again does not
		/// change what an existing control already shows; the control must read the property again.
		/// </summary>
		public static Image StatusWait { get; private set; }
		/// <summary>
		/// Most elements come as a group of three states: Normal for idle, Hover for the pointer
		/// over the element, and Down for pressed. Some groups below have only Normal and Hover,
		/// and a few single images have no state suffix at all.
		/// </summary>
		public static Image BrowserButtonCloseTabNormal { get; private set; }
		public static Image BrowserButtonCloseTabHover { get; private set; }
		public static Image BrowserButtonCloseTabDown { get; private set; }

		/// <summary>
		/// The four caption-button groups in the Form prefix each follow the Normal, Hover, Down
		/// pattern, which gives twelve properties.
		/// </summary>
		public static Image FormButtonMinimizeNormal { get; private set; }
		public static Image FormButtonMinimizeHover { get; private set; }
		public static Image FormButtonMinimizeDown { get; private set; }
		public static Image FormButtonMaximizeNormal { get; private set; }
		public static Image FormButtonMaximizeHover { get; private set; }
		public static Image FormButtonMaximizeDown { get; private set; }
		/// <summary>
		/// The Restore group is loaded from resource members named orig, not restore. Look for the
		/// orig members in the resource sets when you replace these images.
		/// </summary>
		public static Image FormButtonRestoreNormal { get; private set; }
		public static Image FormButtonRestoreHover { get; private set; }
		public static Image FormButtonRestoreDown { get; private set; }
		public static Image FormButtonCloseNormal { get; private set; }
		public static Image FormButtonCloseHover { get; private set; }
		public static Image FormButtonCloseDown { get; private set; }

		/// <summary>
		/// Every property from here to the end carries the Convert prefix. Several are single
		/// images with no state suffix, such as this background, ConvertButtonImageBg,
		/// ConvertButtonPlayerDefault, ConvertButtonSoundControl and ConvertButtonConvertStop.
		/// </summary>
		public static Image ConvertVolumeBackground { get; private set; }
		public static Image ConvertButtonAddHover { get; private set; }
		public static Image ConvertButtonAddNormal { get; private set; }
		public static Image ConvertButtonEditHover { get; private set; }
		public static Image ConvertButtonEditNormal { get; private set; }
		public static Image ConvertButtonAccArrowDown { get; private set; }
		public static Image ConvertButtonAccArrowHover { get; private set; }
		public static Image ConvertButtonAccArrowNormal { get; private set; }
		public static Image ConvertButtonCheckDown { get; private set; }
		public static Image ConvertButtonCheckHover { get; private set; }
		public static Image ConvertButtonCheckNormal { get; private set; }
		/// <summary>
		/// The Radio group is loaded from members named select_down_down, select_hover_hover and
		/// select_normal_normal, so the state word appears twice in each resource name.
		/// </summary>
		public static Image ConvertButtonRadioDown { get; private set; }
		public static Image ConvertButtonRadioHover { get; private set; }
		public static Image ConvertButtonRadioNormal { get; private set; }
		public static Image ConvertButtonConvertDown { get; private set; }
		public static Image ConvertButtonConvertHover { get; private set; }
		public static Image ConvertButtonConvertNormal { get; private set; }
		/// <summary>
		/// A fourth Convert image with no Hover or Down variant beside it. It is loaded from the
		/// convert_stop resource in each set.
		/// </summary>
		public static Image ConvertButtonConvertStop { get; private set; }
		public static Image ConvertButtonFileFormatArrowDown { get; private set; }
		public static Image ConvertButtonFileFormatArrowHover { get; private set; }
		public static Image ConvertButtonFileFormatArrowNormal { get; private set; }
		public static Image ConvertButtonFullscreenDown { get; private set; }
		public static Image ConvertButtonFullscreenHover { get; private set; }
		public static Image ConvertButtonFullscreenNormal { get; private set; }
		public static Image ConvertButtonImageBg { get; private set; }
		public static Image ConvertButtonListCloseNormal { get; private set; }
		public static Image ConvertButtonListArrowImageNormal { get; private set; }
		public static Image ConvertButtonListArrowImageHover { get; private set; }
		public static Image ConvertButtonListEditHover { get; private set; }
		public static Image ConvertButtonListEditNormal { get; private set; }
		public static Image ConvertButtonOpenFoldDown { get; private set; }
		public static Image ConvertButtonOpenFoldHover { get; private set; }
		public static Image ConvertButtonOpenFoldNormal { get; private set; }
		public static Image ConvertButtonOutputDown { get; private set; }
		public static Image ConvertButtonOutputHover { get; private set; }
		public static Image ConvertButtonOutputNormal { get; private set; }
		public static Image ConvertButtonPlayerDefault { get; private set; }
		public static Image ConvertButtonPlayerPlayDown { get; private set; }
		public static Image ConvertButtonPlayerPlayHover { get; private set; }
		public static Image ConvertButtonPlayerPlayNormal { get; private set; }
		/// <summary>
		/// The PlayerPause group is loaded from resource members named play_stop. PlayerStop has
		/// its own group, loaded from player_stop, so keep the two apart when you edit the
		/// mappings.
		/// </summary>
		public static Image ConvertButtonPlayerPauseDown { get; private set; }
		public static Image ConvertButtonPlayerPauseHover { get; private set; }
		public static Image ConvertButtonPlayerPauseNormal { get; private set; }
		public static Image ConvertButtonPlayerSoundDown { get; private set; }
		public static Image ConvertButtonPlayerSoundHover { get; private set; }
		public static Image ConvertButtonPlayerSoundNormal { get; private set; }
		public static Image ConvertButtonPlayerSoundNoDown { get; private set; }
		public static Image ConvertButtonPlayerSoundNoHover { get; private set; }
		public static Image ConvertButtonPlayerSoundNoNormal { get; private set; }
		public static Image ConvertButtonPlayerStopDown { get; private set; }
		public static Image ConvertButtonPlayerStopHover { get; private set; }
		public static Image ConvertButtonPlayerStopNormal { get; private set; }
		public static Image ConvertButtonRemoveSelectedDown { get; private set; }
		public static Image ConvertButtonRemoveSelectedHover { get; private set; }
		public static Image ConvertButtonRemoveSelectedNormal { get; private set; }
		public static Image ConvertButtonScreenshotDown { get; private set; }
		public static Image ConvertButtonScreenshotHover { get; private set; }
		public static Image ConvertButtonScreenshotNormal { get; private set; }
		public static Image ConvertButtonSizeHover { get; private set; }
		public static Image ConvertButtonSizeNormal { get; private set; }
		public static Image ConvertButtonSoundControl { get; private set; }
		public static Image ConvertButtonSoundFormatHover { get; private set; }
		public static Image ConvertButtonSoundFormatNormal { get; private set; }
		public static Image ConvertButtonSubtitleHover { get; private set; }
		public static Image ConvertButtonSubtitleNormal { get; private set; }
		public static Image ConvertButtonVideoFormatDown { get; private set; }
		public static Image ConvertButtonVideoFormatHover { get; private set; }
		public static Image ConvertButtonVideoFormatNormal { get; private set; }
		/// <summary>
		/// Declared here, but both Refresh methods assign it right after the Form button group.
		/// Assignment order does not matter, because all the assignments finish before Refresh
		/// returns.
		/// </summary>
		public static Image ConvertStatusConvertingNormal { get; private set; }
		/// <summary>
		/// The Volume mute and unmute pairs have only Normal and Hover. Their large resources end
		/// in x2, not 2x, so code that builds resource names from a fixed suffix would not find
		/// them.
		/// </summary>
		public static Image ConvertButtonVolumeMuteNormal { get; private set; }
		public static Image ConvertButtonVolumeMuteHover { get; private set; }
		public static Image ConvertButtonVolumeUnMuteHover { get; private set; }
		public static Image ConvertButtonVolumeUnMuteNormal { get; private set; }
		/// <summary>
		/// The Submemu and Memu groups are loaded from members that begin with right_click. Submemu
		/// and Memu are used here as the code spells them.
		/// </summary>
		public static Image ConvertSubmemuArrowDown { get; private set; }
		public static Image ConvertSubmemuArrowHover { get; private set; }
		public static Image ConvertSubmemuArrowNormal { get; private set; }
		/// <summary>
		/// SourceInfo maps to the right_click_info resources, and the Remove group further down
		/// maps to right_click_delete.
		/// </summary>
		public static Image ConvertMemuSourceInfoDown { get; private set; }
		public static Image ConvertMemuSourceInfoHover { get; private set; }
		public static Image ConvertMemuSourceInfoNormal { get; private set; }
		public static Image ConvertMemuAddDown { get; private set; }
		public static Image ConvertMemuAddHover { get; private set; }
		public static Image ConvertMemuAddNormal { get; private set; }
		public static Image ConvertMemuRemoveDown { get; private set; }
		public static Image ConvertMemuRemoveHover { get; private set; }
		public static Image ConvertMemuRemoveNormal { get; private set; }
		public static Image ConvertMemuClearDown { get; private set; }
		public static Image ConvertMemuClearHover { get; private set; }
		public static Image ConvertMemuClearNormal { get; private set; }

		/// <summary>
		/// The three groups after the blank line are loaded from right_click_play, right_click_stop
		/// and right_click_rename, in the same three-state pattern as the menu groups above.
		/// </summary>
		public static Image ConvertMemuPlayDown { get; private set; }
		public static Image ConvertMemuPlayHover { get; private set; }
		public static Image ConvertMemuPlayNormal { get; private set; }
		/// <summary>
		/// The Memu Pause group is loaded from right_click_stop, in the same way that the player
		/// Pause group is loaded from play_stop.
		/// </summary>
		public static Image ConvertMemuPauseDown { get; private set; }
		public static Image ConvertMemuPauseHover { get; private set; }
		public static Image ConvertMemuPauseNormal { get; private set; }
		public static Image ConvertMemuRenameDown { get; private set; }
		public static Image ConvertMemuRenameHover { get; private set; }
		public static Image ConvertMemuRenameNormal { get; private set; }

		/// <summary>
		/// The runtime runs a static constructor once, before the first access to any static member
		/// of the class. Because of that, the first read of any property already sees a full image
		/// set, and callers never need to call Refresh before first use.
		/// </summary>
		static Images()
		{
			Refresh();
		}

		/// <summary>
		/// Can be called again after start-up to load the set that matches the current value of
		/// DpiEx.Scaled. Each call replaces every property assigned by the chosen branch, so a
		/// property that the branch does not assign keeps its previous value.
		/// </summary>
		public static void Refresh()
		{
			// The scale decision is read again on every call rather than stored. For example, if
			// DpiEx.Scaled is true at start-up and false at a later Refresh, the first call loads
			// the 2x images and the second replaces them with the normal-size ones.
			if (DpiEx.Scaled)
			{
				RefreshLarge();
			}
			else
			{
				RefreshNormal();
			}

			// Runs after whichever branch was chosen. Anything it assigns would therefore override
			// the scale-specific value for that property. Its body is currently empty.
			RefreshCommon();
		}

		/// <summary>
		/// Assigns every property from the resource members with the 2x or x2 suffix. It runs only
		/// when DpiEx.Scaled is true, and it sets exactly the same properties as RefreshNormal, so
		/// the two methods must be edited together.
		/// </summary>
		private static void RefreshLarge()
		{
			// Each line reads one member of __ResourceLarge and stores it in the matching
			// property. The property name and the resource name do not always share the same
			// words, so check each mapping one by one rather than assume a naming rule.
			StatusWait = __ResourceLarge.status_wait_2x;
			BrowserButtonCloseTabNormal = __ResourceLarge.browser_close_normal_2x;
			BrowserButtonCloseTabHover = __ResourceLarge.browser_close_hover_2x;
			BrowserButtonCloseTabDown = __ResourceLarge.browser_close_down_2x;

			FormButtonMinimizeNormal = __ResourceLarge.min_normal_2x;
			FormButtonMinimizeHover = __ResourceLarge.min_hover_2x;
			FormButtonMinimizeDown = __ResourceLarge.min_down_2x;

			FormButtonMaximizeNormal = __ResourceLarge.max_normal_2x;
			FormButtonMaximizeHover = __ResourceLarge.max_hover_2x;
			FormButtonMaximizeDown = __ResourceLarge.max_down_2x;

			// The Restore caption button takes the orig resources here, as it does in
			// RefreshNormal.
			FormButtonRestoreNormal = __ResourceLarge.orig_normal_2x;
			FormButtonRestoreHover = __ResourceLarge.orig_hover_2x;
			FormButtonRestoreDown = __ResourceLarge.orig_down_2x;

			FormButtonCloseNormal = __ResourceLarge.close_normal_2x;
			FormButtonCloseHover = __ResourceLarge.close_hover_2x;
			FormButtonCloseDown = __ResourceLarge.close_down_2x;

			ConvertStatusConvertingNormal = __ResourceLarge.convert_status_converting_normal_2x;
			ConvertVolumeBackground = __ResourceLarge.volume_adjust_sound_bg_2x;
			ConvertButtonAddHover = __ResourceLarge.add_hover_2x;
			ConvertButtonAddNormal = __ResourceLarge.add_2x;
			ConvertButtonEditHover = __ResourceLarge.edit_hover_2x;
			ConvertButtonEditNormal = __ResourceLarge.edit_normal_2x;
			ConvertButtonAccArrowDown = __ResourceLarge.convert_acc_arrow_down_2x;
			ConvertButtonAccArrowHover = __ResourceLarge.convert_acc_arrow_hover_2x;
			ConvertButtonAccArrowNormal = __ResourceLarge.convert_acc_arrow_normal_2x;
			ConvertButtonCheckDown = __ResourceLarge.check_down_2x;
			ConvertButtonCheckHover = __ResourceLarge.check_hover_2x;
			ConvertButtonCheckNormal = __ResourceLarge.check_normal_2x;
			// The Radio properties take the select resources, with the state word doubled in each
			// name.
			ConvertButtonRadioDown = __ResourceLarge.select_down_down_2x;
			ConvertButtonRadioHover = __ResourceLarge.select_hover_hover_2x;
			ConvertButtonRadioNormal = __ResourceLarge.select_normal_normal_2x;
			ConvertButtonConvertDown = __ResourceLarge.convert_down_2x;
			ConvertButtonConvertHover = __ResourceLarge.convert_hover_2x;
			ConvertButtonConvertNormal = __ResourceLarge.convert_normal_2x;
			ConvertButtonConvertStop = __ResourceLarge.convert_stop_2x;
			ConvertButtonFileFormatArrowDown = __ResourceLarge.convert_file_format_arrow_down_2x;
			ConvertButtonFileFormatArrowHover = __ResourceLarge.convert_file_format_arrow_hover_2x;
			ConvertButtonFileFormatArrowNormal = __ResourceLarge.convert_file_format_arrow_normal_2x;
			ConvertButtonFullscreenDown = __ResourceLarge.convert_fullscreen_down_2x;
			ConvertButtonFullscreenHover = __ResourceLarge.convert_fullscreen_hover_2x;
			ConvertButtonFullscreenNormal = __ResourceLarge.convert_fullscreen_normal_2x;
			ConvertButtonImageBg = __ResourceLarge.convert_image_bg_2x;
			ConvertButtonListCloseNormal = __ResourceLarge.conver_list_tab_close_normal_2x;
			ConvertButtonListArrowImageNormal = __ResourceLarge.convert_list_arrow_image_2x;
			ConvertButtonListArrowImageHover = __ResourceLarge.convert_list_arrow_image_hover_2x;
			ConvertButtonListEditHover = __ResourceLarge.convert_list_edit_hover_2x;
			ConvertButtonListEditNormal = __ResourceLarge.convert_list_edit_normal_2x;
			ConvertButtonOpenFoldDown = __ResourceLarge.convert_open_fold_down_2x;
			ConvertButtonOpenFoldHover = __ResourceLarge.convert_open_fold_hover_2x;
			ConvertButtonOpenFoldNormal = __ResourceLarge.convert_open_fold_normal_2x;
			ConvertButtonOutputDown = __ResourceLarge.convert_output_down_2x;
			ConvertButtonOutputHover = __ResourceLarge.convert_output_hover_2x;
			ConvertButtonOutputNormal = __ResourceLarge.convert_output_normal_2x;
			ConvertButtonPlayerDefault = __ResourceLarge.convert_player_default_2x;
			ConvertButtonPlayerPlayDown = __ResourceLarge.player_play_down_2x;
			ConvertButtonPlayerPlayHover = __ResourceLarge.player_play_hover_2x;
			ConvertButtonPlayerPlayNormal = __ResourceLarge.player_play_normal_2x;
			// The player Pause properties take the play_stop_2x resources, and the Stop properties
			// further down take player_stop_2x.
			ConvertButtonPlayerPauseDown = __ResourceLarge.play_stop_down_2x;
			ConvertButtonPlayerPauseHover = __ResourceLarge.play_stop_hover_2x;
			ConvertButtonPlayerPauseNormal = __ResourceLarge.play_stop_normal_2x;
			ConvertButtonPlayerSoundDown = __ResourceLarge.player_sound_down_2x;
			ConvertButtonPlayerSoundHover = __ResourceLarge.player_sound_hover_2x;
			ConvertButtonPlayerSoundNormal = __ResourceLarge.player_sound_normal_2x;
			ConvertButtonPlayerSoundNoDown = __ResourceLarge.play_sound_no_down_2x;
			ConvertButtonPlayerSoundNoHover = __ResourceLarge.play_sound_no_hover_2x;
			ConvertButtonPlayerSoundNoNormal = __ResourceLarge.play_sound_no_normal_2x;
			ConvertButtonPlayerStopDown = __ResourceLarge.player_stop_down_2x;
			ConvertButtonPlayerStopHover = __ResourceLarge.player_stop_hover_2x;
			ConvertButtonPlayerStopNormal = __ResourceLarge.player_stop_normal_2x;
			ConvertButtonRemoveSelectedDown = __ResourceLarge.convert_remove_selected_down_2x;
			ConvertButtonRemoveSelectedHover = __ResourceLarge.convert_remove_selected_hover_2x;
			ConvertButtonRemoveSelectedNormal = __ResourceLarge.convert_remove_selected_normal_2x;
			ConvertButtonScreenshotDown = __ResourceLarge.convert_screenshot_down_2x;
			ConvertButtonScreenshotHover = __ResourceLarge.convert_screenshot_hover_2x;
			ConvertButtonScreenshotNormal = __ResourceLarge.convert_screenshot_normal_2x;
			ConvertButtonSizeHover = __ResourceLarge.convert_size_hover_2x;
			ConvertButtonSizeNormal = __ResourceLarge.convert_size_normal_2x;
			ConvertButtonSoundControl = __ResourceLarge.convert_sound_control_2x;
			ConvertButtonSoundFormatHover = __ResourceLarge.convert_sound_format_hover_2x;
			ConvertButtonSoundFormatNormal = __ResourceLarge.convert_sound_format_normal_2x;
			ConvertButtonSubtitleHover = __ResourceLarge.convert_subtitle_hover_2x;
			ConvertButtonSubtitleNormal = __ResourceLarge.convert_subtitle_normal_2x;
			ConvertButtonVideoFormatDown = __ResourceLarge.convert_video_format_down_2x;
			ConvertButtonVideoFormatHover = __ResourceLarge.convert_video_format_hover_2x;
			ConvertButtonVideoFormatNormal = __ResourceLarge.convert_video_format_normal_2x;
			// These four large resources use the x2 suffix, unlike the 2x suffix on the rest of
			// this method. The name in this code must match the resource member exactly.
			ConvertButtonVolumeMuteNormal = __ResourceLarge.soundmute_bar_normal_x2;
			ConvertButtonVolumeMuteHover = __ResourceLarge.soundmute_bar_hover_x2;
			ConvertButtonVolumeUnMuteNormal = __ResourceLarge.soundunmute_bar_normal_x2;
			ConvertButtonVolumeUnMuteHover = __ResourceLarge.soundunmute_bar_hover_x2;
			// From here to the end of the method, the menu images come from the right_click
			// resources in Down, Hover, Normal order within each group.
			ConvertSubmemuArrowDown = __ResourceLarge.right_click_arrow_down_2x;
			ConvertSubmemuArrowHover = __ResourceLarge.right_click_arrow_hover_2x;
			ConvertSubmemuArrowNormal = __ResourceLarge.right_click_arrow_normal_2x;
			ConvertMemuSourceInfoDown = __ResourceLarge.right_click_info_down_2x;
			ConvertMemuSourceInfoHover = __ResourceLarge.right_click_info_hover_2x;
			ConvertMemuSourceInfoNormal = __ResourceLarge.right_click_info_normal_2x;
			ConvertMemuAddDown = __ResourceLarge.right_click_add_down_2x;
			ConvertMemuAddHover = __ResourceLarge.right_click_add_hover_2x;
			ConvertMemuAddNormal = __ResourceLarge.right_click_add_normal_2x;
			ConvertMemuRemoveDown = __ResourceLarge.right_click_delete_down_2x;
			ConvertMemuRemoveHover = __ResourceLarge.right_click_delete_hover_2x;
			ConvertMemuRemoveNormal = __ResourceLarge.right_click_delete_normal_2x;
			ConvertMemuClearDown = __ResourceLarge.right_click_clear_down_2x;
			ConvertMemuClearHover = __ResourceLarge.right_click_clear_hover_2x;
			ConvertMemuClearNormal = __ResourceLarge.right_click_clear_normal_2x;
			ConvertMemuPlayDown = __ResourceLarge.right_click_play_down_2x;
			ConvertMemuPlayHover = __ResourceLarge.right_click_play_hover_2x;
			ConvertMemuPlayNormal = __ResourceLarge.right_click_play_normal_2x;
			// The Memu Pause properties take right_click_stop, which matches the play_stop mapping
			// used for the player Pause button.
			ConvertMemuPauseDown = __ResourceLarge.right_click_stop_down_2x;
			ConvertMemuPauseHover = __ResourceLarge.right_click_stop_hover_2x;
			ConvertMemuPauseNormal = __ResourceLarge.right_click_stop_normal_2x;
			ConvertMemuRenameDown = __ResourceLarge.right_click_rename_down_2x;
			ConvertMemuRenameHover = __ResourceLarge.right_click_rename_hover_2x;
			ConvertMemuRenameNormal = __ResourceLarge.right_click_rename_normal_2x;
		}

		/// <summary>
		/// Assigns the same properties as RefreshLarge from __ResourceNormal members, whose names
		/// have no scale suffix. It runs when DpiEx.Scaled is false, and it is also the branch
		/// taken on first load at normal scale.
		/// </summary>
		private static void RefreshNormal()
		{
			// Each line mirrors the line in the same position in RefreshLarge, with the 2x or x2
			// suffix removed from the resource name. Keeping the two methods in the same order
			// makes a missing or mismatched property easy to see.
			StatusWait = __ResourceNormal.status_wait;
			BrowserButtonCloseTabNormal = __ResourceNormal.browser_close_normal;
			BrowserButtonCloseTabHover = __ResourceNormal.browser_close_hover;
			BrowserButtonCloseTabDown = __ResourceNormal.browser_close_down;

			FormButtonMinimizeNormal = __ResourceNormal.min_normal;
			FormButtonMinimizeHover = __ResourceNormal.min_hover;
			FormButtonMinimizeDown = __ResourceNormal.min_down;

			FormButtonMaximizeNormal = __ResourceNormal.max_normal;
			FormButtonMaximizeHover = __ResourceNormal.max_hover;
			FormButtonMaximizeDown = __ResourceNormal.max_down;

			// The orig resources again supply the Restore group, to match the large set.
			FormButtonRestoreNormal = __ResourceNormal.orig_normal;
			FormButtonRestoreHover = __ResourceNormal.orig_hover;
			FormButtonRestoreDown = __ResourceNormal.orig_down;

			FormButtonCloseNormal = __ResourceNormal.close_normal;
			FormButtonCloseHover = __ResourceNormal.close_hover;
			FormButtonCloseDown = __ResourceNormal.close_down;

			ConvertStatusConvertingNormal = __ResourceNormal.convert_status_converting_normal;
			ConvertVolumeBackground = __ResourceNormal.volume_adjust_sound_bg;
			ConvertButtonAddHover = __ResourceNormal.add_hover;
			ConvertButtonAddNormal = __ResourceNormal.add;
			ConvertButtonEditHover = __ResourceNormal.edit_hover;
			ConvertButtonEditNormal = __ResourceNormal.edit_normal;
			ConvertButtonAccArrowDown = __ResourceNormal.convert_acc_arrow_down;
			ConvertButtonAccArrowHover = __ResourceNormal.convert_acc_arrow_hover;
			ConvertButtonAccArrowNormal = __ResourceNormal.convert_acc_arrow_normal;
			ConvertButtonCheckDown = __ResourceNormal.check_down;
			ConvertButtonCheckHover = __ResourceNormal.check_hover;
			ConvertButtonCheckNormal = __ResourceNormal.check_normal;
			// The select resources supply the Radio group, as they do in the large set.
			ConvertButtonRadioDown = __ResourceNormal.select_down_down;
			ConvertButtonRadioHover = __ResourceNormal.select_hover_hover;
			ConvertButtonRadioNormal = __ResourceNormal.select_normal_normal;
			ConvertButtonConvertDown = __ResourceNormal.convert_down;
			ConvertButtonConvertHover = __ResourceNormal.convert_hover;
			ConvertButtonConvertNormal = __ResourceNormal.convert_normal;
			ConvertButtonConvertStop = __ResourceNormal.convert_stop;
			ConvertButtonFileFormatArrowDown = __ResourceNormal.convert_file_format_arrow_down;
			ConvertButtonFileFormatArrowHover = __ResourceNormal.convert_file_format_arrow_hover;
			ConvertButtonFileFormatArrowNormal = __ResourceNormal.convert_file_format_arrow_normal;
			ConvertButtonFullscreenDown = __ResourceNormal.convert_fullscreen_down;
			ConvertButtonFullscreenHover = __ResourceNormal.convert_fullscreen_hover;
			ConvertButtonFullscreenNormal = __ResourceNormal.convert_fullscreen_normal;
			ConvertButtonImageBg = __ResourceNormal.convert_image_bg;
			ConvertButtonListCloseNormal = __ResourceNormal.conver_list_tab_close_normal;
			ConvertButtonListArrowImageNormal = __ResourceNormal.convert_list_arrow_image;
			ConvertButtonListArrowImageHover = __ResourceNormal.convert_list_arrow_image_hover;
			ConvertButtonListEditHover = __ResourceNormal.convert_list_edit_hover;
			ConvertButtonListEditNormal = __ResourceNormal.convert_list_edit_normal;
			ConvertButtonOpenFoldDown = __ResourceNormal.convert_open_fold_down;
			ConvertButtonOpenFoldHover = __ResourceNormal.convert_open_fold_hover;
			ConvertButtonOpenFoldNormal = __ResourceNormal.convert_open_fold_normal;
			ConvertButtonOutputDown = __ResourceNormal.convert_output_down;
			ConvertButtonOutputHover = __ResourceNormal.convert_output_hover;
			ConvertButtonOutputNormal = __ResourceNormal.convert_output_normal;
			ConvertButtonPlayerDefault = __ResourceNormal.convert_player_default;
			ConvertButtonPlayerPlayDown = __ResourceNormal.player_play_down;
			ConvertButtonPlayerPlayHover = __ResourceNormal.player_play_hover;
			ConvertButtonPlayerPlayNormal = __ResourceNormal.player_play_normal;
			// The play_stop resources again supply the player Pause group.
			ConvertButtonPlayerPauseDown = __ResourceNormal.play_stop_down;
			ConvertButtonPlayerPauseHover = __ResourceNormal.play_stop_hover;
			ConvertButtonPlayerPauseNormal = __ResourceNormal.play_stop_normal;
			ConvertButtonPlayerSoundDown = __ResourceNormal.player_sound_down;
			ConvertButtonPlayerSoundHover = __ResourceNormal.player_sound_hover;
			ConvertButtonPlayerSoundNormal = __ResourceNormal.player_sound_normal;
			ConvertButtonPlayerSoundNoDown = __ResourceNormal.play_sound_no_down;
			ConvertButtonPlayerSoundNoHover = __ResourceNormal.play_sound_no_hover;
			ConvertButtonPlayerSoundNoNormal = __ResourceNormal.play_sound_no_normal;
			ConvertButtonPlayerStopDown = __ResourceNormal.player_stop_down;
			ConvertButtonPlayerStopHover = __ResourceNormal.player_stop_hover;
			ConvertButtonPlayerStopNormal = __ResourceNormal.player_stop_normal;
			ConvertButtonRemoveSelectedDown = __ResourceNormal.convert_remove_selected_down;
			ConvertButtonRemoveSelectedHover = __ResourceNormal.convert_remove_selected_hover;
			ConvertButtonRemoveSelectedNormal = __ResourceNormal.convert_remove_selected_normal;
			ConvertButtonScreenshotDown = __ResourceNormal.convert_screenshot_down;
			ConvertButtonScreenshotHover = __ResourceNormal.convert_screenshot_hover;
			ConvertButtonScreenshotNormal = __ResourceNormal.convert_screenshot_normal;
			ConvertButtonSizeHover = __ResourceNormal.convert_size_hover;
			ConvertButtonSizeNormal = __ResourceNormal.convert_size_normal;
			ConvertButtonSoundControl = __ResourceNormal.convert_sound_control;
			ConvertButtonSoundFormatHover = __ResourceNormal.convert_sound_format_hover;
			ConvertButtonSoundFormatNormal = __ResourceNormal.convert_sound_format_normal;
			ConvertButtonSubtitleHover = __ResourceNormal.convert_subtitle_hover;
			ConvertButtonSubtitleNormal = __ResourceNormal.convert_subtitle_normal;
			ConvertButtonVideoFormatDown = __ResourceNormal.convert_video_format_down;
			ConvertButtonVideoFormatHover = __ResourceNormal.convert_video_format_hover;
			ConvertButtonVideoFormatNormal = __ResourceNormal.convert_video_format_normal;
			// Without a suffix, the volume bar resource names match the pattern of the rest of
			// this method, unlike their x2 counterparts in RefreshLarge.
			ConvertButtonVolumeMuteNormal = __ResourceNormal.soundmute_bar_normal;
			ConvertButtonVolumeMuteHover = __ResourceNormal.soundmute_bar_hover;
			ConvertButtonVolumeUnMuteNormal = __ResourceNormal.soundunmute_bar_normal;
			ConvertButtonVolumeUnMuteHover = __ResourceNormal.soundunmute_bar_hover;
			ConvertSubmemuArrowDown = __ResourceNormal.right_click_arrow_down;
			ConvertSubmemuArrowHover = __ResourceNormal.right_click_arrow_hover;
			ConvertSubmemuArrowNormal = __ResourceNormal.right_click_arrow_normal;
			ConvertMemuSourceInfoDown = __ResourceNormal.right_click_info_down;
			ConvertMemuSourceInfoHover = __ResourceNormal.right_click_info_hover;
			ConvertMemuSourceInfoNormal = __ResourceNormal.right_click_info_normal;
			ConvertMemuAddDown = __ResourceNormal.right_click_add_down;
			ConvertMemuAddHover = __ResourceNormal.right_click_add_hover;
			ConvertMemuAddNormal = __ResourceNormal.right_click_add_normal;
			ConvertMemuRemoveDown = __ResourceNormal.right_click_delete_down;
			ConvertMemuRemoveHover = __ResourceNormal.right_click_delete_hover;
			ConvertMemuRemoveNormal = __ResourceNormal.right_click_delete_normal;
			ConvertMemuClearDown = __ResourceNormal.right_click_clear_down;
			ConvertMemuClearHover = __ResourceNormal.right_click_clear_hover;
			ConvertMemuClearNormal = __ResourceNormal.right_click_clear_normal;
			ConvertMemuPlayDown = __ResourceNormal.right_click_play_down;
			ConvertMemuPlayHover = __ResourceNormal.right_click_play_hover;
			ConvertMemuPlayNormal = __ResourceNormal.right_click_play_normal;
			// The right_click_stop resources supply the menu Pause group, as they do in
			// RefreshLarge.
			ConvertMemuPauseDown = __ResourceNormal.right_click_stop_down;
			ConvertMemuPauseHover = __ResourceNormal.right_click_stop_hover;
			ConvertMemuPauseNormal = __ResourceNormal.right_click_stop_normal;
			ConvertMemuRenameDown = __ResourceNormal.right_click_rename_down;
			ConvertMemuRenameHover = __ResourceNormal.right_click_rename_hover;
			ConvertMemuRenameNormal = __ResourceNormal.right_click_rename_normal;
		}

		/// <summary>
		/// Called by Refresh after either branch on every call. It is the place for assignments
		/// that do not depend on scale, and it currently changes no property.
		/// </summary>
		private static void RefreshCommon()
		{
			// do nothing
		}
	}
}
