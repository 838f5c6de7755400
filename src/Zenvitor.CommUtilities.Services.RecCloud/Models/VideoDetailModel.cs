/*
 * Public video detail with a nested Category holding id and title.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    public class VideoDetailModel
    {

        public Category category { get; set; }
        public string uniq_id { get; set; }

        public string title { get; set; }
        public string description { get; set; }

        public ulong size { get; set; }

        public long created_at { get; set; }

        /// <summary>
        /// status and permission are plain ints; nothing here ties them to StatueEnum or
        /// PermissionEnum, so compare by casting.
        /// </summary>
        public int status { get; set; }

        public int permission { get; set; }

        public int play_count { get; set; }

        public int like_count { get; set; }

        public long duration { get; set; }

        public string cover { get; set; }

    }

    public class Category
    {
        public string id { get; set; }
        public string title { get; set; }
    }
}
