using System.Drawing;

namespace Zenvitor.VideoConverter.Resources
{
    /// <summary>
    /// Skin images of the converter. The art is not part of this checkout: each name is a blank
    /// 32x32 transparent placeholder.
    /// </summary>
    public static class Images
    {
        private static Image Blank() => new Bitmap(32, 32);

        public static Image arrow_down { get; } = Blank();
        public static Image arrow_up { get; } = Blank();
        public static Image close_normal { get; } = Blank();
        public static Image control_video_bar { get; } = Blank();
        public static Image edit_add { get; } = Blank();
        public static Image edit_add_down { get; } = Blank();
        public static Image edit_add_hover { get; } = Blank();
        public static Image edit_adjust { get; } = Blank();
        public static Image edit_adjust_disable { get; } = Blank();
        public static Image edit_crop { get; } = Blank();
        public static Image edit_crop_down { get; } = Blank();
        public static Image edit_crop_hover { get; } = Blank();
        public static Image edit_effect { get; } = Blank();
        public static Image edit_effect_control { get; } = Blank();
        public static Image edit_effect_disable { get; } = Blank();
        public static Image edit_play_next_file { get; } = Blank();
        public static Image edit_play_next_file_down { get; } = Blank();
        public static Image edit_play_next_file_hover { get; } = Blank();
        public static Image edit_play_next_video { get; } = Blank();
        public static Image edit_play_next_video_down { get; } = Blank();
        public static Image edit_play_next_video_hover { get; } = Blank();
        public static Image edit_play_pre_file { get; } = Blank();
        public static Image edit_play_pre_file_down { get; } = Blank();
        public static Image edit_play_pre_file_hover { get; } = Blank();
        public static Image edit_play_pre_video { get; } = Blank();
        public static Image edit_play_pre_video_down { get; } = Blank();
        public static Image edit_play_pre_video_hover { get; } = Blank();
        public static Image edit_play_select { get; } = Blank();
        public static Image edit_play_select_disable { get; } = Blank();
        public static Image edit_play_select_hover { get; } = Blank();
        public static Image edit_play_stop_down { get; } = Blank();
        public static Image edit_play_stop_hover { get; } = Blank();
        public static Image edit_reset { get; } = Blank();
        public static Image edit_reset_hover { get; } = Blank();
        public static Image edit_stop_select { get; } = Blank();
        public static Image edit_subtitle { get; } = Blank();
        public static Image edit_subtitle_disable { get; } = Blank();
        public static Image edit_trim { get; } = Blank();
        public static Image edit_trim_disable { get; } = Blank();
        public static Image edit_wartermark_fold { get; } = Blank();
        public static Image edit_wartermark_fold_down { get; } = Blank();
        public static Image edit_wartermark_fold_hover { get; } = Blank();
        public static Image edit_wartermark_font { get; } = Blank();
        public static Image edit_wartermark_font_down { get; } = Blank();
        public static Image edit_wartermark_font_hover { get; } = Blank();
        public static Image edit_watermark { get; } = Blank();
        public static Image edit_watermark_disable { get; } = Blank();
        public static Image list_merge_lock { get; } = Blank();
        public static Image mirror_down { get; } = Blank();
        public static Image mirror_right { get; } = Blank();
        public static Image music_pic { get; } = Blank();
        public static Image other_list_play_down { get; } = Blank();
        public static Image other_list_play_hover { get; } = Blank();
        public static Image other_list_play_normal { get; } = Blank();
        public static Image play_down { get; } = Blank();
        public static Image play_hover { get; } = Blank();
        public static Image play_normal { get; } = Blank();
        public static Image player_loop_down { get; } = Blank();
        public static Image player_loop_hover { get; } = Blank();
        public static Image player_loop_normal { get; } = Blank();
        public static Image player_noloop_down { get; } = Blank();
        public static Image player_noloop_hover { get; } = Blank();
        public static Image player_noloop_normal { get; } = Blank();
        public static Image player_size_half_down { get; } = Blank();
        public static Image player_size_half_hover { get; } = Blank();
        public static Image player_size_half_normal { get; } = Blank();
        public static Image player_size_once_down { get; } = Blank();
        public static Image player_size_once_hover { get; } = Blank();
        public static Image player_size_once_normal { get; } = Blank();
        public static Image player_size_twice_down { get; } = Blank();
        public static Image player_size_twice_hover { get; } = Blank();
        public static Image player_size_twice_normal { get; } = Blank();
        public static Image player_subtitle_hide_down { get; } = Blank();
        public static Image player_subtitle_hide_hover { get; } = Blank();
        public static Image player_subtitle_hide_normal { get; } = Blank();
        public static Image player_subtitle_show_down { get; } = Blank();
        public static Image player_subtitle_show_hover { get; } = Blank();
        public static Image player_subtitle_show_normal { get; } = Blank();
        public static Image player_zoom_large_down { get; } = Blank();
        public static Image player_zoom_large_hover { get; } = Blank();
        public static Image player_zoom_large_normal { get; } = Blank();
        public static Image player_zoom_mini_down { get; } = Blank();
        public static Image player_zoom_mini_hover { get; } = Blank();
        public static Image player_zoom_mini_normal { get; } = Blank();
        public static Image rotate_left { get; } = Blank();
        public static Image rotate_right { get; } = Blank();
        public static Image subtitle_charset_down { get; } = Blank();
        public static Image subtitle_charset_hover { get; } = Blank();
        public static Image subtitle_charset_normal { get; } = Blank();
        public static Image volume_down { get; } = Blank();
        public static Image volume_hover { get; } = Blank();
        public static Image volume_no_down { get; } = Blank();
        public static Image volume_no_hover { get; } = Blank();
        public static Image volume_no_normal { get; } = Blank();
        public static Image volume_normal { get; } = Blank();
    }
}
