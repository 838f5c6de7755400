/*
 * Request for editing a video's details. It is built through the two-argument constructor with
 * title and language. Description, password, playlists and the defaults below are set through
 * properties.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using System;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    public class VideoEditRequest
    {
        /// <summary>
        /// 视频访问权限：1-受保护, 2-公开, 3-私有, 默认公开
        /// </summary>
        public int permission { get; set; } = (int)PermissionEnum.Public;

        /// <summary>
        /// 视频封面资源ID, 默认-1
        /// </summary>
        public string cover_resource_id { get; set; } = "-1";

        /// <summary>
        /// Marked obsolete with the error flag, so any call to this constructor fails to compile.
        /// </summary>
        [Obsolete("app_id, app_version is not necessary now.", true)]
        public VideoEditRequest(string title, string app_lang, string app_id, string app_version, string description = null, string password = null)
        {
            this.title = title;
            this.description = description;
            this.password = password;
            this.app_lang = app_lang;
            this.app_id = app_id;
            this.app_version = app_version;
        }

        /// <summary>
        /// Leaves every other string and the playlist list null. permission starts at 2 (Public)
        /// and cover_resource_id at "-1". Because both constructors take arguments, there is no
        /// parameterless one.
        /// </summary>
        public VideoEditRequest(string title, string app_lang)
        {
            this.title = title;
            this.app_lang = app_lang;
        }

        public string title { get; set; }
        public string description { get; set; }

        public string password { get; set; }

        /// <summary>
        /// 该视频所属的播放列表
        /// </summary>
        public List<string> playlist_uniqids { get; set; }

        public string app_lang { get; set; }
        public string app_id { get; set; }

        public string app_version { get; set; }
    }
}
