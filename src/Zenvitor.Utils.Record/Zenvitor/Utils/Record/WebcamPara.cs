/*
 * Mutable settings holder with three float values and a background image path, which starts as an
 * empty string rather than null.
 */
namespace Zenvitor.Utils.Record
{

    public class WebcamPara
    {
        public float Whiten { get; set; }

        public float Blur { get; set; }

        public float Brightness { get; set; }

        public string BackgroundImagePath { get; set; } = "";
    }
}
