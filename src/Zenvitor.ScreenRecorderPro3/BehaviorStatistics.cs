/*
 * Collects usage statistics for the recorder and sends them to a reporting service, and hands a
 * recorded file to an external video editor. Per-id counter records are accumulated under a lock
 * by AddNewCount. SaveStatisticsNew writes all of them as JSON to DataFile, then
 * UploadUserBehaviorData submits that file on a background thread while the caller waits up to
 * three seconds. The RealTimeSetDataNew overloads send a single event at once: they add version,
 * app type, country, a seconds timestamp and, in most variants, language and registration state to
 * the caller's pairs, and submit them as a one-item "items" array. VideoEditingBehavior finds an
 * installed editor through running processes and uninstall registry keys, writes the licence and
 * the file path into that editor's app-data folder, and then starts it, shows a download dialog or
 * opens a purchase page.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.CommUtilities.Native.Passport;
using static Zenvitor.CommUtilities.Utils;
using log4net;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using Zenvitor.CommUtilities;
using static Zenvitor.CommUtilities.Report;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    /// 用户行为统计
    /// </summary>
    static class BehaviorStatistics
    {
        /// <summary>
        /// Failures in saving, uploading and real-time submission are written to this logger and
        /// not rethrown, so statistics errors do not reach the UI code that triggers them.
        /// </summary>
        static ILog log = LogManager.GetLogger(typeof(BehaviorStatistics));

        /// <summary>
        /// SaveStatisticsNew overwrites this file each time it runs, and the background upload
        /// reads it back by path. When there are no records it is written as an empty string, not
        /// deleted.
        /// </summary>
        public static readonly string DataFile = Path.Combine(AppSettings.UserAppDataPath, "Behavior.data");


        /// <summary>
        /// Keeps a per-hotkey usage tally in memory; nothing in this class reads or resets it.
        /// </summary>
        internal class BehaviorsHotkey
        {
            /// <summary>
            /// Keys use the default string comparer, which is ordinal and case-sensitive, so
            /// "Ctrl+A" and "ctrl+a" are counted separately.
            /// </summary>
            private Dictionary<string, int> hotkeysUsage = new Dictionary<string, int>();

            public void CountHotkeyUsage(string hotkey)
            {
                // Null or empty hotkey text is ignored, so no empty key can ever enter the
                // dictionary.
                if (!string.IsNullOrEmpty(hotkey))
                {
                    // A hotkey already seen is incremented in place. For example, "F9" reported
                    // three times ends at 3: the first call adds it with 1, and the next two take
                    // this branch.
                    if (hotkeysUsage.ContainsKey(hotkey))
                    {
                        hotkeysUsage[hotkey] += 1;
                        return;
                    }

                    // Reached only on the first use of a given hotkey; the early return above
                    // keeps Add from being called with a duplicate key.
                    hotkeysUsage.Add(hotkey, 1);
                }
            }
        }

        /// <summary>
        /// Five per-recording flags that start false. Callers are expected to call Reset between
        /// recordings, because the shared instance below is never recreated.
        /// </summary>
        internal class BehaviorsInRecording
        {
            public bool SystemLevelChanged { get; set; } = false;
            public bool MicrophoneLeveChanged { get; set; } = false;
            public bool ScreenshotUsed { get; set; } = false;
            public bool RecEditUsed { get; set; } = false;
            public bool HotkeyUsed { get; set; } = false;

            /// <summary>
            /// Clears every flag back to false, so state from one recording does not carry into the
            /// next.
            /// </summary>
            public void Reset()
            {
                SystemLevelChanged = false;
                MicrophoneLeveChanged = false;
                ScreenshotUsed = false;
                RecEditUsed = false;
                HotkeyUsed = false;
            }
        }

        /// <summary>
        /// Single shared instances for the whole process. The private setters mean callers change
        /// these objects but cannot swap them out.
        /// </summary>
        public static BehaviorsHotkey Hotkey { get; private set; } = new BehaviorsHotkey();
        public static BehaviorsInRecording InRecording { get; private set; } = new BehaviorsInRecording();

        /// <summary>
        /// Starts with an empty handler, so invoking it works even before anyone subscribes.
        /// VideoEditingBehavior raises it with true before showing the editor download dialog and
        /// with false after it returns.
        /// </summary>
        public static event Action<bool> MaskedAction = new Action<bool>((bool a) => { });

        /// <summary>
        /// One compression measurement: the mode value passed by the caller, plus the byte sizes
        /// before and after.
        /// </summary>
        class compress_size_pair
        {
            public int compress_mode { get; set; }
            public long compress_size_before { get; set; }
            public long compress_size_after { get; set; }
        }

        /// <summary>
        /// Record filled through keyed SetData calls. String fields default to empty rather than
        /// null, so serializing them never yields null strings.
        /// </summary>
        class RecDataOld
        {
            public string region_type { get; set; } = string.Empty;
            public string region_resolution { get; set; } = string.Empty;
            public int only_camera { get; set; }
            public int only_audio { get; set; }
            public int mouse_click_enabled { get; set; }
            public int mouse_hotspot_enabled { get; set; }
            public int camera_enabled { get; set; }
            public string audio_input { get; set; } = string.Empty;
            public string audio_format { get; set; } = string.Empty;
            public string video_format { get; set; } = string.Empty;
            public int duration { get; set; }
            /// <summary>
            /// A plain field, not a property, and null until the first compress_size entry is
            /// accepted by the four-argument SetData.
            /// </summary>
            public List<compress_size_pair> compress_sizes;
            public int changed_level_s { get; set; }
            public int changed_level_m { get; set; }
            public int screenshot_used { get; set; }
            public int edit_used { get; set; }
            public int hotkey_used { get; set; }
            public string create_type { get; set; } = string.Empty;

            public int zoom_used { get; set; }
            public int zoom_change_used { get; set; }
            public int zoom_fix_used { get; set; }
            public int whiteboard_used { get; set; }

            public int lock_window_selected { get; set; }
            public int lock_window_recorded { get; set; }
            public int dropdown_opened { get; set; }
            public int dropdown_recorded { get; set; }
            public int game_mode_selected { get; set; }
            public int game_mode_recorded { get; set; }
            public int screenshot_all_used { get; set; }
            public int screenshot_files_count { get; set; }
            public int notifyicon_menu_used { get; set; }

            /// <summary>
            /// Assigns one of six string fields chosen by key. Any other key, including an int
            /// field's name, is silently ignored.
            /// </summary>
            public void SetData(string key, string value)
            {
                switch (key)
                {
                    case "region_type":
                        region_type = value;
                        break;
                    case "region_resolution":
                        region_resolution = value;
                        break;
                    case "audio_input":
                        audio_input = value;
                        break;
                    case "audio_format":
                        audio_format = value;
                        break;
                    case "video_format":
                        video_format = value;
                        break;
                    case "create_type":
                        create_type = value;
                        break;
                    default:
                        break;
                }

            }

            /// <summary>
            /// Two behaviours are mixed here. Setting-style keys (only_camera through hotkey_used,
            /// and screenshot_files_count) overwrite the value, while usage keys from zoom_used
            /// onward accumulate with +=. For example, duration set to 10 and then 20 ends at 20,
            /// but zoom_used set with 1 three times ends at 3.
            /// </summary>
            public void SetData(string key, int value)
            {
                switch (key)
                {
                    case "only_camera":
                        only_camera = value;
                        break;
                    case "only_audio":
                        only_audio = value;
                        break;
                    case "mouse_click_enabled":
                        mouse_click_enabled = value;
                        break;
                    case "mouse_hotspot_enabled":
                        mouse_hotspot_enabled = value;
                        break;
                    case "camera_enabled":
                        camera_enabled = value;
                        break;
                    case "duration":
                        duration = value;
                        break;
                    case "changed_level_s":
                        changed_level_s = value;
                        break;
                    case "changed_level_m":
                        changed_level_m = value;
                        break;
                    case "screenshot_used":
                        screenshot_used = value;
                        break;
                    case "edit_used":
                        edit_used = value;
                        break;
                    case "hotkey_used":
                        hotkey_used = value;
                        break;
                    case "zoom_used":
                        zoom_used += value;
                        break;
                    case "zoom_change_used":
                        zoom_change_used += value;
                        break;
                    case "zoom_fix_used":
                        zoom_fix_used += value;
                        break;
                    case "whiteboard_used":
                        whiteboard_used += value;
                        break;
                    case "lock_window_selected":
                        lock_window_selected += value;
                        break;
                    case "lock_window_recorded":
                        lock_window_recorded += value;
                        break;
                    case "dropdown_opened":
                        dropdown_opened += value;
                        break;
                    case "dropdown_recorded":
                        dropdown_recorded += value;
                        break;
                    case "game_mode_selected":
                        game_mode_selected += value;
                        break;
                    case "game_mode_recorded":
                        game_mode_recorded += value;
                        break;
                    case "screenshot_all_used":
                        screenshot_all_used += value;
                        break;
                    case "screenshot_files_count":
                        // Overwrites rather than adds, unlike its neighbours. Two calls with 4 and
                        // then 6 leave 6, not 10.
                        screenshot_files_count = value;
                        break;
                    case "notifyicon_menu_used":
                        notifyicon_menu_used += value;
                        break;
                    default:
                        break;
                }

            }

            /// <summary>
            /// Accepts only the "compress_size" key, and only when both sizes are strictly
            /// positive. A call with sizeAfter 0 is dropped, and the list is not even created.
            /// </summary>
            public void SetData(string key, int value, long sizeBefore, long sizeAfter)
            {
                if (key == "compress_size" && sizeBefore > 0 && sizeAfter > 0)
                {
                    // The list is created lazily on the first accepted entry, and later entries
                    // append to it in call order.
                    compress_sizes = compress_sizes ?? new List<compress_size_pair>();
                    compress_sizes.Add(new compress_size_pair() { compress_mode = value, compress_size_before = sizeBefore, compress_size_after = sizeAfter });
                }
            }
        }

        /// <summary>
        /// One counter record per id in newCountDatas. The public fields initialised inline capture
        /// version, app type, language, registration state and country when the record is
        /// constructed. Those values therefore reflect the moment AddNewCount first saw the id, not
        /// the moment of saving.
        /// </summary>
        class RecDataNew
        {
            /// <summary>
            /// Fields and auto-properties alike are public, so the JSON serializer writes both into
            /// the saved "items" array.
            /// </summary>
            public string version = App.Version;
            public string apptype = AppSettings.AppType;
            public string language = AppSettings.Language;
            public int screen_recording_times { get; set; }
            public int window_recording_times { get; set; }
            public int game_recording_times { get; set; }
            public int voice_recording_times { get; set; }
            public int camera_recording_times { get; set; }

            public int purchase_window_clicks_of_trial { get; set; }
            public int not_watermark_default_times { get; set; }
            public int pic_watermark_default_times { get; set; }
            public int text_watermark_default_times { get; set; }
            public int camera_recording { get; set; }





            /// <summary>
            /// Evaluated once at construction as the string "1" or "0"; registering later does not
            /// change records that already exist.
            /// </summary>
            public string is_vip = RegisterMgr.IsRegistered ? "1" : "0";
            public int clicks_of_shopping_cart_at_top_menu_bar { get; set; }
            public int clicks_of_login_at_top_menu_bar { get; set; }
            public int clicks_of_more_at_top_menu_bar { get; set; }
            public int clicks_of_settings_at_top_menu_bar { get; set; }
            public int clicks_of_service_at_top_menu_bar { get; set; }
            public int clicks_of_return_at_mainpanel { get; set; }
            public int clicks_of_video_list_at_mainpanel { get; set; }
            public int clicks_of_auto_stop_at_mainpanel { get; set; }
            public int clicks_of_auto_cut_at_mainpanel { get; set; }
            public int clicks_of_plan_task_at_mainpanel { get; set; }
            public int clicks_of_default_water_mark_at_mainpanel { get; set; }
            public int clicks_of_window_display_at_mainpanel { get; set; }
            public int clicks_of_window_teleprompter_at_mainpanel { get; set; }
            public int clicks_of_sound_option_mainpanel { get; set; }
            public int clicks_of_camera_option_mainpanel { get; set; }
            public int clicks_of_default_keyboard_show_at_mainpanel { get; set; }
            public int use_hotkey_recording_times { get; set; }
            public int clicks_of_pause_recording { get; set; }
            public int clicks_of_stop_recording { get; set; }
            public int clicks_of_spot_light_recording { get; set; }
            public int clicks_of_Zoom_in_or_out_recording { get; set; }
            public int clicks_of_screenshot_recording { get; set; }
            public int clicks_of_graf_recording { get; set; }
            public int clicks_of_show_mainpanel_recording { get; set; }
            public int clicks_of_float_display_at_mainpanel { get; set; }
            public int clicks_of_merge_mainlist { get; set; }
            public int clicks_of_batch_delete_mainlist { get; set; }
            public int clicks_of_edit_video_mainlist { get; set; }
            public int clicks_of_view_mainlist { get; set; }
            public int clicks_of_edit_mainlist { get; set; }
            public int clicks_of_compress_mainlist { get; set; }
            public int clicks_of_upload_mainlist { get; set; }
            public int clicks_of_upload_right_mainlist { get; set; }
            public int clicks_of_open_folder_mainlist { get; set; }
            public int clicks_of_delete_mainlist { get; set; }
            public int clicks_of_advance_edit_mainlist { get; set; }
            public int clicks_of_select_all_mainlist { get; set; }
            public int clicks_of_rename_mainlist { get; set; }
            public int clicks_of_openurl_right_mainlist { get; set; }
            public int clicks_of_copyfile_right_mainlist { get; set; }
            public int clicks_of_more_part_edit_mainlist { get; set; }
            public int clicks_of_shopping_vip_editer { get; set; }
            public int clicks_of_drag_editer { get; set; }
            public int clicks_of_view_editer { get; set; }
            public int clicks_of_edit_start_time_editer { get; set; }
            public int clicks_of_edit_end_time_editer { get; set; }
            public int clicks_of_remove_water_mark_editer { get; set; }
            public int clicks_of_add_water_mark_editer { get; set; }
            public int clicks_of_add_credits_titles_editer { get; set; }
            public int clicks_of_advance_edit_editer { get; set; }
            public int clicks_of_export_editer { get; set; }
            public int clicks_of_audio_Volumn_editer { get; set; }
            public int clicks_of_return_mainpanel_editer { get; set; }
            public int hotkey_of_screenshot { get; set; }
            public int clicks_of_cancel_edit_editer { get; set; }
            public int start_renew_file_times { get; set; }
            public int success_renew_file_times { get; set; }
            public int clicks_of_more_part_edit_editer { get; set; }
            public int clicks_of_openurl_mainlist { get; set; }
            public int clicks_of_hdplay_mainlist { get; set; }
            public int clicks_of_add_chatvideo_editer { get; set; }
            public int clicks_of_add_subtitle_editer { get; set; }
            public int clicks_of_add_speetchtotext_editer { get; set; }
            public int clicks_of_add_videotrim_editer { get; set; }
            public int clicks_of_add_videocrop_editer { get; set; }
            public int clicks_of_add_videonormal_editer { get; set; }
            public int clicks_of_upload_editer { get; set; }
            public int clicks_of_uploadshare_editer { get; set; }
            public int auto_stop_recording_times { get; set; }
            public int auto_cut_recording_times { get; set; }
            public int plan_tasks_recording_times { get; set; }
            public int default_water_mark_recording_times { get; set; }
            public int clicks_of_service_at_error { get; set; }
            public int clicks_of_help_at_error { get; set; }
            /// <summary>
            /// The English name of the current Windows region, taken once when the record is
            /// created.
            /// </summary>
            public string country = RegionInfo.CurrentRegion.EnglishName;

            /// <summary>
            /// Maps a key string to a counter. Nearly every counter accumulates, so AddNewCount
            /// with its default value of 1 works as a click counter. Unknown keys fall to default
            /// and are ignored without error.
            /// </summary>
            public void SetData(string key, int value)
            {
                switch (key)
                {
                    case "screen_recording_times":
                        screen_recording_times += value;
                        break;
                    case "window_recording_times":
                        window_recording_times += value;
                        break;
                    case "voice_recording_times":
                        voice_recording_times += value;
                        break;
                    case "camera_recording_times":
                        camera_recording_times += value;
                        break;
                    case "game_recording_times":
                        game_recording_times += value;
                        break;
                    // The only counter in this switch that overwrites instead of adding. Values 2
                    // and then 5 leave 5, not 7.
                    case "purchase_window_clicks_of_trial":
                        purchase_window_clicks_of_trial = value;
                        break;
                    case "not_watermark_default_times":
                        not_watermark_default_times += value;
                        break;
                    case "pic_watermark_default_times":
                        pic_watermark_default_times += value;
                        break;
                    case "text_watermark_default_times":
                        text_watermark_default_times += value;
                        break;
                    case "clicks_of_shopping_cart_at_top_menu_bar":
                        clicks_of_shopping_cart_at_top_menu_bar += value;
                        break;
                    case "clicks_of_login_at_top_menu_bar":
                        clicks_of_login_at_top_menu_bar += value;
                        break;
                    case "clicks_of_service_at_top_menu_bar":
                        clicks_of_service_at_top_menu_bar += value;
                        break;
                    case "clicks_of_settings_at_top_menu_bar":
                        clicks_of_settings_at_top_menu_bar += value;
                        break;
                    case "clicks_of_more_at_top_menu_bar":
                        clicks_of_more_at_top_menu_bar += value;
                        break;
                    case "clicks_of_return_at_mainpanel":
                        clicks_of_return_at_mainpanel += value;
                        break;
                    case "clicks_of_video_list_at_mainpanel":
                        clicks_of_video_list_at_mainpanel += value;
                        break;
                    case "clicks_of_auto_stop_at_mainpanel":
                        clicks_of_auto_stop_at_mainpanel += value;
                        break;
                    case "clicks_of_auto_cut_at_mainpanel":
                        clicks_of_auto_cut_at_mainpanel += value;
                        break;
                    case "clicks_of_plan_task_at_mainpanel":
                        clicks_of_plan_task_at_mainpanel += value;
                        break;
                    case "clicks_of_default_water_mark_at_mainpanel":
                        clicks_of_default_water_mark_at_mainpanel += value;
                        break;
                    case "clicks_of_window_display_at_mainpanel":
                        clicks_of_window_display_at_mainpanel += value;
                        break;
                    case "clicks_of_window_teleprompter_at_mainpanel":
                        clicks_of_window_teleprompter_at_mainpanel += value;
                        break;
                    case "clicks_of_sound_option_mainpanel":
                        clicks_of_sound_option_mainpanel += value;
                        break;
                    case "clicks_of_camera_option_mainpanel":
                        clicks_of_camera_option_mainpanel += value;
                        break;
                    case "clicks_of_default_keyboard_show_at_mainpanel":
                        clicks_of_default_keyboard_show_at_mainpanel += value;
                        break;
                    case "use_hotkey_recording_times":
                        use_hotkey_recording_times += value;
                        break;
                    case "clicks_of_pause_recording":
                        clicks_of_pause_recording += value;
                        break;
                    case "clicks_of_stop_recording":
                        clicks_of_stop_recording += value;
                        break;
                    case "clicks_of_spot_light_recording":
                        clicks_of_spot_light_recording += value;
                        break;
                    case "clicks_of_Zoom_in_or_out_recording":
                        clicks_of_Zoom_in_or_out_recording += value;
                        break;
                    case "clicks_of_screenshot_recording":
                        clicks_of_screenshot_recording += value;
                        break;
                    case "clicks_of_graf_recording":
                        clicks_of_graf_recording += value;
                        break;
                    case "clicks_of_show_mainpanel_recording":
                        clicks_of_show_mainpanel_recording += value;
                        break;
                    case "clicks_of_float_display_at_mainpanel":
                        clicks_of_float_display_at_mainpanel += value;
                        break;
                    case "clicks_of_merge_mainlist":
                        clicks_of_merge_mainlist += value;
                        break;
                    case "clicks_of_batch_delete_mainlist":
                        clicks_of_batch_delete_mainlist += value;
                        break;
                    case "clicks_of_edit_video_mainlist":
                        clicks_of_edit_video_mainlist += value;
                        break;
                    case "clicks_of_view_mainlist":
                        clicks_of_view_mainlist += value;
                        break;
                    case "clicks_of_edit_mainlist":
                        clicks_of_edit_mainlist += value;
                        break;
                    case "clicks_of_compress_mainlist":
                        clicks_of_compress_mainlist += value;
                        break;
                    case "clicks_of_upload_mainlist":
                        clicks_of_upload_mainlist += value;
                        break;
                    case "clicks_of_upload_right_mainlist":
                        clicks_of_upload_right_mainlist += value;
                        break;
                    case "clicks_of_open_folder_mainlist":
                        clicks_of_open_folder_mainlist += value;
                        break;
                    case "clicks_of_delete_mainlist":
                        clicks_of_delete_mainlist += value;
                        break;
                    case "clicks_of_advance_edit_mainlist":
                        clicks_of_advance_edit_mainlist += value;
                        break;
                    case "clicks_of_select_all_mainlist":
                        clicks_of_select_all_mainlist += value;
                        break;
                    case "clicks_of_rename_mainlist":
                        clicks_of_rename_mainlist += value;
                        break;
                    case "clicks_of_openurl_right_mainlist":
                        clicks_of_openurl_right_mainlist += value;
                        break;
                    case "clicks_of_copyfile_right_mainlist":
                        clicks_of_copyfile_right_mainlist += value;
                        break;
                    case "clicks_of_more_part_edit_mainlist":
                        clicks_of_more_part_edit_mainlist += value;
                        break;
                    case "clicks_of_hdplay_mainlist":
                        clicks_of_hdplay_mainlist += value;
                        break;
                    case "clicks_of_add_chatvideo_editer":
                        clicks_of_add_chatvideo_editer += value;
                        break;
                    case "clicks_of_add_subtitle_editer":
                        clicks_of_add_subtitle_editer += value;
                        break;
                    case "clicks_of_add_speetchtotext_editer":
                        clicks_of_add_speetchtotext_editer += value;
                        break;
                    case "clicks_of_add_videotrim_editer":
                        clicks_of_add_videotrim_editer += value;
                        break;
                    case "clicks_of_add_videocrop_editer":
                        clicks_of_add_videocrop_editer += value;
                        break;
                    case "clicks_of_add_videonormal_editer":
                        clicks_of_add_videonormal_editer += value;
                        break;
                    case "clicks_of_upload_editer":
                        clicks_of_upload_editer += value;
                        break;
                    case "clicks_of_uploadshare_editer":
                        clicks_of_uploadshare_editer += value;
                        break;
                    case "clicks_of_shopping_vip_editer":
                        clicks_of_shopping_vip_editer += value;
                        break;
                    case "clicks_of_drag_editer":
                        clicks_of_drag_editer += value;
                        break;
                    case "clicks_of_view_editer":
                        clicks_of_view_editer += value;
                        break;
                    case "clicks_of_edit_start_time_editer":
                        clicks_of_edit_start_time_editer += value;
                        break;
                    case "clicks_of_edit_end_time_editer":
                        clicks_of_edit_end_time_editer += value;
                        break;
                    case "clicks_of_remove_water_mark_editer":
                        clicks_of_remove_water_mark_editer += value;
                        break;
                    case "clicks_of_add_water_mark_editer":
                        clicks_of_add_water_mark_editer += value;
                        break;
                    case "clicks_of_add_credits_titles_editer":
                        clicks_of_add_credits_titles_editer += value;
                        break;
                    case "clicks_of_advance_edit_editer":
                        clicks_of_advance_edit_editer += value;
                        break;
                    case "clicks_of_export_editer":
                        clicks_of_export_editer += value;
                        break;
                    case "clicks_of_audio_Volumn_editer":
                        clicks_of_audio_Volumn_editer += value;
                        break;
                    case "clicks_of_return_mainpanel_editer":
                        clicks_of_return_mainpanel_editer += value;
                        break;
                    case "hotkey_of_screenshot":
                        hotkey_of_screenshot += value;
                        break;
                    case "clicks_of_cancel_edit_editer":
                        clicks_of_cancel_edit_editer += value;
                        break;
                    case "start_renew_file_times":
                        start_renew_file_times += value;
                        break;
                    case "success_renew_file_times":
                        success_renew_file_times += value;
                        break;
                    case "clicks_of_more_part_edit_editer":
                        clicks_of_more_part_edit_editer += value;
                        break;
                    case "clicks_of_openurl_mainlist":
                        clicks_of_openurl_mainlist += value;
                        break;
                    case "auto_stop_recording_times":
                        auto_stop_recording_times += value;
                        break;
                    case "auto_cut_recording_times":
                        auto_cut_recording_times += value;
                        break;
                    case "plan_tasks_recording_times":
                        plan_tasks_recording_times += value;
                        break;
                    case "default_water_mark_recording_times":
                        default_water_mark_recording_times += value;
                        break;
                    case "clicks_of_service_at_error":
                        clicks_of_service_at_error += value;
                        break;
                    case "clicks_of_help_at_error":
                        clicks_of_help_at_error += value;
                        break;
                    default:
                        break;
                }

            }
        }
        /// <summary>
        /// AddNewCount holds this lock around the lookup, insert and update of newCountDatas, so
        /// concurrent callers cannot add the same id twice.
        /// </summary>
        private static object mutex = new object();
        /// <summary>
        /// One record per distinct id passed to AddNewCount. Records stay in memory for the process
        /// lifetime and are written out by SaveStatisticsNew.
        /// </summary>
        private static Dictionary<string, RecDataNew> newCountDatas = new Dictionary<string, RecDataNew>();
        /// <summary>
        /// Reads the uuid from Config.ini in the application directory and returns a purchase URL
        /// carrying the full version and that uuid. Any exception, such as a failed ini read, is
        /// logged, and the method returns an empty string instead.
        /// </summary>
        public static string GetEvviriaBuyParam()
        {
            try
            {
                // The path is built by concatenation, so it relies on BaseDirectory ending with a
                // directory separator.
                Ini ini = new Ini(AppDomain.CurrentDomain.BaseDirectory + "Config.ini");
                string uuid = ini.Get("Config", "uuid");
                return "http://vip.partner-shop.example/pay/rec.html?version=" + App.VersionEntirely + "&uuid=" + uuid;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("GetEvviriaBuyParam: {0}.", ex.Message);
            }
            return "";
        }

        /// <summary>
        /// Increments, or for the few overwrite keys sets, one counter in the record for id; value
        /// defaults to 1. For example, two calls of ("main", "clicks_of_merge_mainlist") leave that
        /// counter at 2 in the "main" record. A null or empty id or key is ignored.
        /// </summary>
        public static void AddNewCount(string id, string key, int value = 1)
        {
            if (string.IsNullOrEmpty(id) || string.IsNullOrEmpty(key))
            {
                return;
            }
            lock (mutex)
            {
                // The first call for an id creates its record, which fixes that record's version,
                // language, country and registration fields at this moment.
                if (!newCountDatas.ContainsKey(id))
                {
                    newCountDatas.Add(id, new RecDataNew());
                }
                newCountDatas[id].SetData(key, value);
            }
        }

        /// <summary>
        /// Sends one event immediately, with no batching. The caller's dictionary is modified,
        /// because the common fields are added to it. If it already holds one of those keys,
        /// Dictionary.Add throws to the caller before anything is sent.
        /// </summary>
        public static void RealTimeSetDataNew(Dictionary<string, string> dic)
        {
            RealTimeUpdateBehaviorNew(dic);
        }
        /// <summary>
        /// Like the overload above, but the same JSON is also submitted through Report with the
        /// given appid, and no userID is added.
        /// </summary>
        public static void RealTimeSetDataNew(Dictionary<string, string> dic, int appid)
        {
            RealTimeUpdateBehaviorNew(dic, appid);
        }

        /// <summary>
        /// Sends a single key/value event, wrapped in a new dictionary, so the caller has no
        /// dictionary of its own to be modified.
        /// </summary>
        public static void RealTimeSetDataNew(string key, string value)
        {
            RealTimeUpdateBehaviorNew(key, value);
        }

        /// <summary>
        /// Writes all accumulated records to DataFile and then runs the upload on the calling
        /// thread. That call can hold this method for up to three seconds.
        /// </summary>
        public static void SaveStatisticsNew()
        {
            try
            {
                log.InfoFormat("SaveStatisticsNew: {0}.", "startsave");

                List<RecDataNew> recDatas = new List<RecDataNew>();
                // Copies the current records into a list, so the serialized set is fixed at this
                // point.
                recDatas.AddRange(newCountDatas.Values);

                string json = string.Empty;

                // With no records, json stays empty and the file is truncated to zero length. The
                // upload still runs afterwards.
                if (recDatas.Count > 0)
                {
                    // The output shape is {"items":[record, ...]}, one object per id. The ids
                    // themselves are not written.
                    json = JsonConvert.SerializeObject(new Dictionary<string, List<RecDataNew>>() { { "items", recDatas } });
                    log.Debug(json);
                }

                File.WriteAllText(DataFile, json);
                UploadUserBehaviorData();

                log.InfoFormat("SaveStatisticsNew: {0}.", "endsave");
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while save statis data: {0}.", ex.Message);
            }

        }

        /// <summary>
        /// Does nothing in debug mode. Otherwise the calling thread loops until three seconds have
        /// passed or App.IsUploadFinish becomes true, and it starts the upload thread on the first
        /// pass of that loop.
        /// </summary>
        public static void UploadUserBehaviorData()
        {
            if (!App.IsDebugMode)
            {
                DateTime time = DateTime.Now;
                Thread th = null;
                // If App.IsUploadFinish is already true on entry, the loop body never runs, so no
                // upload thread is started on this call.
                while (DateTime.Now.Subtract(time).TotalSeconds < 3 && !App.IsUploadFinish)//延迟三秒统计
                {
                    // Checking th == null ensures the loop creates exactly one upload thread per
                    // call, however many times it cycles.
                    if (th == null)
                    {
                        th = new Thread(() =>
                        {
                            log.InfoFormat("UploadUserBehaviorData: {0}.", "startupload");
                            try
                            {
                                // The completion handler sets the shared flag that ends the
                                // waiting loop above. The handler is attached each time a thread
                                // runs.
                                SubmitUserBehaviorService.OnSubmitUserBehaviorDataCompleted += (string a, string b) =>
                                {
                                    App.IsUploadFinish = true;
                                };
                                // Submits by file path, so it reads whatever SaveStatisticsNew
                                // last wrote to DataFile.
                                SubmitUserBehaviorService.SubmitUserBehaviorData(DataFile, false);
                            }
                            catch (Exception e)
                            {
                                log.Error(e);
                            }
                            log.InfoFormat("UploadUserBehaviorData: {0}.", "endupload");
                        });
                        // A background thread does not keep the process alive, so an upload still
                        // running after the three-second wait can be cut off when the application
                        // exits.
                        th.IsBackground = true;
                        th.Start();
                    }
                }
            }
        }

        /// <param name="path">文件路径</param>
        public static void VideoEditingBehavior(string path = "", INotifyPropertyChanged VM = null)
        {
            // programPath receives an editor's install directory from the registry, and path1 the
            // backslash-prefixed exe name appended to it later. dir is the product's app-data
            // folder, which receives the licence copy and the ini files. type is 0 when neither
            // checked editor process is running, 1 when the first is running and 2 when the second
            // is.
            string programPath = "";
            string path1 = "";
            string dir = "";
            string filename = "passport.userinfo";
            Zenvitor.CommUtilities.Native.Common.Product productInfo = null;
            int type = 0;
            // Outside the App.IsDrateVan build, product 107's folder is the default. It is
            // replaced with product 221's folder only when a process with the second editor name
            // is running and the first is not.
            if (!App.IsDrateVan)
            {
                productInfo = App.GetProductInfo(107, AppSettings.Language);
                dir = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor"), productInfo.Identify);
                // One snapshot of the running processes. Names are compared exactly, without the
                // .exe extension, as Process.ProcessName reports them.
                Process[] processes = Process.GetProcesses();
                if (processes.Any(process => process.ProcessName == "Video Editor Pro"))
                {
                    type = 1;
                }
                else if (processes.Any(process => process.ProcessName == "BeeCut"))
                {
                    productInfo = App.GetProductInfo(221, AppSettings.Language);
                    dir = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor"), productInfo.Identify);
                    type = 2;
                }
            }
            try
            {
                // The value that Inno Setup installers write under their uninstall key, holding
                // the installation directory.
                string InnoSetupAppPathKeyName = "Inno Setup: App Path";
                if (!App.IsDrateVan)
                {
                    // The registry is consulted only when no editor process is running. The two
                    // uninstall keys are tried in order, and the first match wins.
                    if (type == 0)
                    {

                        // Registry.GetValue returns null when either the key or the value is
                        // missing, so this test needs no exception handling.
                        if (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{3089CCCD-BC5F-4309-A3C1-45B5ACA7A5E7}_is1", InnoSetupAppPathKeyName, null) != null)
                        {
                            RegistryKey vide = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{3089CCCD-BC5F-4309-A3C1-45B5ACA7A5E7}_is1", false);
                            programPath = vide.GetValue(InnoSetupAppPathKeyName, "").ToString(); //InnoSetup安装时写入的注册表项
                            path1 = "\\Video Editor Pro.exe";
                        }

                        else if (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{CA76BFA8-1862-49D7-B2C7-AE3D6CF40E53}_is1", InnoSetupAppPathKeyName, null) != null)
                        {
                            // The second editor was found installed, so dir is switched to product
                            // 221's folder; the licence and path written below then go to that
                            // editor.
                            RegistryKey vide = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{CA76BFA8-1862-49D7-B2C7-AE3D6CF40E53}_is1", false);
                            programPath = vide.GetValue(InnoSetupAppPathKeyName, "").ToString(); //InnoSetup安装时写入的注册表项
                            path1 = "\\BeeCut.exe";
                            productInfo = App.GetProductInfo(221, AppSettings.Language);
                            dir = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor"), productInfo.Identify);
                        }
                        else//SaasPlugin
                        {
                            // Neither editor is installed. The MaskedAction pair brackets the
                            // download dialog, and Config.ini in the default product folder gets
                            // AppType set to "saas-plugin". programPath stays empty here, which
                            // matters for the fallback lookup below.
                            MaskedAction?.Invoke(true);
                            Helpers.VideoEditDownLoadDialogHelper.Show(VM);
                            var subIni = new Ini(Path.Combine(dir, "Config.ini"));
                            subIni.Write("Main", "AppType", "saas-plugin");
                            MaskedAction?.Invoke(false);
                        }
                    }
                }
                else
                {
                    // The App.IsDrateVan build checks a single uninstall key. When it is absent,
                    // programPath stays empty, and the purchase-page branch after the catch runs.
                    if (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{160288F0-2C46-47E6-973D-F8F8D0577965}_is1", InnoSetupAppPathKeyName, null) != null)
                    {//Dratevan
                        RegistryKey vide = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{160288F0-2C46-47E6-973D-F8F8D0577965}_is1", false);
                        programPath = vide.GetValue(InnoSetupAppPathKeyName, "").ToString(); //InnoSetup安装时写入的注册表项
                        path1 = "\\DrateVan Video Editor.exe";
                    }
                }

                // For every build but DrateVan, the method always returns at the end of this block
                // or leaves through the catch. The launch and purchase code after the catch is
                // therefore reached only by DrateVan or after an exception.
                if (!App.IsDrateVan)
                {
                    // The licence is copied only when the account is both logged in and activated;
                    // otherwise the editor gets only the ini file.
                    if (Account.IsLogged && Account.IsActived)
                    {
                        string copypath = Path.Combine(dir, filename);
                        bool copyret = Passport.Instance.CopyLicence(copypath);
                        log.Info($"VideoEditingCommandImpl copyret:{copyret}");
                    }
                    // The recorded path is written to RecFilePath.ini in dir, both as UTF-8 text
                    // under RecFilePath and as Base64 under RecFilePath2. The key is written empty
                    // first and then overwritten with the path.
                    Ini iniPath = new Ini(Path.Combine(dir, "RecFilePath.ini"));
                    iniPath.WriteString("Path", "RecFilePath", "", "utf-8");

                    iniPath.WriteString("Path", "RecFilePath", GetUtf8(path), "utf-8");
                    iniPath.Write("Path", "RecFilePath2", Zenvitor.CommUtilities.Utils.Base64.Encode(path));
                    // A process launch happens only when no editor was running (type 0). With type
                    // 1 or 2, only the licence and ini are written, and the method returns.
                    if (type == 0)
                    {
                        // Empty here means neither uninstall key matched, so the first key is read
                        // directly. If that key is missing, OpenSubKey returns null and GetValue
                        // throws. The catch then takes over, and since programPath is still empty
                        // outside the App.IsDrateVan build, nothing is launched.
                        if (string.IsNullOrEmpty(programPath))
                        {
                            RegistryKey vide = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{3089CCCD-BC5F-4309-A3C1-45B5ACA7A5E7}_is1", false);

                            programPath = vide.GetValue(InnoSetupAppPathKeyName, "").ToString(); //InnoSetup安装时写入的注册表项
                            path1 = "\\Video Editor Pro.exe";
                        }

                        // A plain string join: an install directory read as "C:\Tools\Ed" plus a
                        // path1 of "\Ed.exe" gives "C:\Tools\Ed\Ed.exe".
                        programPath += path1;
                        // The launch runs on a thread-pool task with a fixed argument. An
                        // exception from Process.Start there is not seen by the catch around this
                        // block.
                        Task.Factory.StartNew(() =>
                        {
                            if (!string.IsNullOrEmpty(programPath))
                            {
                                Process.Start(programPath, "fromapowerrec");
                            }
                        });

                    }
                    return;
                }
            }
            catch (Exception e)
            {
                // The exception goes to the console, not to the log, and execution continues into
                // the fallback below.
                Console.WriteLine(e.ToString());
            }
            // For DrateVan, an empty path means no installed editor, and the purchase page is
            // opened. Any other path has path1 appended and is started without arguments.
            if (string.IsNullOrWhiteSpace(programPath))
            {
                if (App.IsDrateVan)
                {
                    // The query string adds a fixed source value and the current app type to
                    // product 377's URL.
                    Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(App.GetProductInfo(377, AppSettings.Language).ProductUrl + "?from=easeusrecexperts&apptype=" + AppSettings.AppType);
                }
            }
            else
            {
                programPath += path1;
                Process.Start(programPath);
            }
        }

        /// <summary>
        /// Encodes the string to UTF-8 bytes and decodes them again. Well-formed text comes back
        /// unchanged, while an unpaired surrogate becomes U+FFFD under the default UTF8Encoding
        /// fallback. Null input throws from GetBytes.
        /// </summary>
        public static string GetUtf8(string unicodeString)
        {
            UTF8Encoding utf8 = new System.Text.UTF8Encoding();
            Byte[] encodedBytes = utf8.GetBytes(unicodeString);
            return utf8.GetString(encodedBytes);
        }

        /// <summary>
        /// A lighter real-time event: only version, app type, country and timestamp are added, with
        /// no language, registration flag or userID.
        /// </summary>
        public static void RealTimeUpdateBehaviorSimple(Dictionary<string, string> dic)
        {
            // The Unix epoch is shifted to local time and subtracted from local now, which gives
            // seconds since the epoch. For example, at UTC+8 the start is 08:00 local on the epoch
            // day, and a local time of 08:00:10 on that day yields 10.
            DateTime timeStart = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - timeStart).TotalSeconds;
            // These Add calls mutate the caller's dictionary and sit outside the try. A caller
            // dictionary that already has any of these keys gets an ArgumentException back.
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType);
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            dic.Add("time_stamp", time_stamp.ToString());
            // Serialized as {"items":[{...}]}, the same wrapper shape SaveStatisticsNew uses for
            // the file.
            string content = JsonConvert.SerializeObject(new { items = new Dictionary<string, string>[] { dic } });
            try
            {
                // Submission errors are logged and swallowed, so the caller continues either way.
                SubmitUserBehaviorService.SubmitUserBehaviorData(content);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }


        /// <summary>
        /// The fullest real-time event: it adds language, registration flag, country and timestamp,
        /// plus userID when an account is logged in.
        /// </summary>
        private static void RealTimeUpdateBehaviorNew(Dictionary<string, string> dic)
        {
            DateTime timeStart = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - timeStart).TotalSeconds;
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType);
            dic.Add("language", AppSettings.Language);
            dic.Add("is_vip", RegisterMgr.IsRegistered ? "1" : "0");
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            dic.Add("time_stamp", time_stamp.ToString());

            try
            {
                // Account access is wrapped in an empty catch, so a failing account lookup just
                // leaves userID out of the event.
                if (Account.IsLogged)
                {
                    dic.Add("userID", Account.Uid);
                }
            }
            catch { }
            string content = JsonConvert.SerializeObject(new { items = new Dictionary<string, string>[] { dic } });
            try
            {
                SubmitUserBehaviorService.SubmitUserBehaviorData(content);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Sends the same enriched event, without userID, to both the behaviour service and Report
        /// under appid.
        /// </summary>
        private static void RealTimeUpdateBehaviorNew(Dictionary<string, string> dic,int appid)
        {
            DateTime timeStart = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - timeStart).TotalSeconds;
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType);
            dic.Add("language", AppSettings.Language);
            dic.Add("is_vip", RegisterMgr.IsRegistered ? "1" : "0");
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            dic.Add("time_stamp", time_stamp.ToString());            
            string content = JsonConvert.SerializeObject(new { items = new Dictionary<string, string>[] { dic } });
            try
            {
                SubmitUserBehaviorService.SubmitUserBehaviorData(content);
                // Runs only if the first submission did not throw; when it does throw, neither the
                // log nor the caller can tell which target failed.
                Zenvitor.CommUtilities.Report.SubmitUserBehaviorData(content, appid);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Builds a one-entry dictionary from key and value and enriches it like the dictionary
        /// overload. If key equals a common field name such as "version", the following Add throws
        /// to the caller, because these Adds are outside the try.
        /// </summary>
        private static void RealTimeUpdateBehaviorNew(string key, string value)
        {
            DateTime timeStart = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - timeStart).TotalSeconds;
            // ToDictionary over a single anonymous item produces a dictionary holding exactly that
            // one pair.
            Dictionary<string, string> dic = new[] { new { key = key, value = value } }.ToDictionary(items => items.key, items => items.value);
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType);
            dic.Add("language", AppSettings.Language);
            // Defaults to "0" when reading the registration state throws, so a failure there still
            // lets the event be sent.
            bool is_vip = false;
            try
            {
                is_vip = RegisterMgr.IsRegistered;
            }
            catch
            {

            }
            dic.Add("is_vip", is_vip ? "1" : "0");
            dic.Add("time_stamp", time_stamp.ToString());
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);

            try
            {
                if (Account.IsLogged)
                {
                    dic.Add("userID", Account.Uid);
                }
            }
            catch
            {

            }
            string content = JsonConvert.SerializeObject(new { items = new Dictionary<string, string>[] { dic } });

            try
            {
                SubmitUserBehaviorService.SubmitUserBehaviorData(content);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Parses with long.TryParse, returning 0 for null, empty, non-numeric or out-of-range
        /// text. For example, "42" gives 42, " -5 " gives -5 because whitespace and sign are
        /// allowed, "4x" gives 0 and "99999999999999999999" gives 0.
        /// </summary>
        public static long StrToLong(string str)
        {
            long num = 0;
            if (!string.IsNullOrEmpty(str))
            {
                if (long.TryParse(str, out num))
                {
                    return num;
                }
            }
            return 0;
        }
    }
}
