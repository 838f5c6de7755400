namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Form fields for a vocal/accompaniment separation upload.
    /// </summary>
    public class AccompanimentFileRequest
    {
        /// <summary>
        /// 文件，或者是文件路径
        /// </summary>
        public string file { get; set; }

        /// <summary>
        /// mp3,wav
        /// </summary>
        public string format { get; set; } = "mp3";
    }
}
