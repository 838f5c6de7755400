/*
 * Request and response shapes for adding videos to a playlist and creating a playlist. The
 * property names are lowercase with underscores and carry no attributes.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    #region AccountInfo

    public class AddVideoToPlayListRequest
    {
        public string[] video_uniqids { get; set; }
    }

    public class CreatePlayListRequest
    {
        /// <summary>
        /// Sets only title and app_lang; description, password, email and type keep their defaults
        /// until the caller assigns them.
        /// </summary>
        public CreatePlayListRequest(string title, string app_lang)
        {
            this.title = title;
            this.app_lang = app_lang;
        }

        /// <summary>
        /// Defaults to 2 unless the caller overrides it.
        /// </summary>
        public int permission { get; set; } = 2;

        public string title { get; set; }
        public string description { get; set; }
        public string password { get; set; }
        public string email { get; set; }
        public int type { get; set; }
        public string app_lang { get; set; }
    }

    public class CreatePlayListResponseData
    {
        public string uniq_id { get; set; }
        public string title { get; set; }
        public string description { get; set; }
        public string permission { get; set; }
        public string open_url { get; set; }
    }


    #endregion AccountInfo
}
