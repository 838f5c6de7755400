/*
 * Describes output video sizes as display text paired with pixel dimensions, backed by a fixed
 * list of presets. KnowSizes builds the choice list on demand. It measures the combined screen
 * bounds, stores a new full-screen entry in the shared FullScreenInfo field, and then appends only
 * the presets that are smaller than the screen. GetFromKnownSizes maps a preset's text back to its
 * dimensions. ToString returns the text, so list controls show it.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.LightEditorPro.Models
{
    class SizeInfo
    {
        /// <summary>
        /// Presets are found by their exact Desc text. Some sizes repeat under different
        /// descriptions, such as 1920x1080 and 1024x768.
        /// </summary>
        static List<SizeInfo> knownSizes = new List<SizeInfo>()
        {
            new SizeInfo("1920x1080 HD (1080P)",new System.Drawing.Size(1920,1080)),
            new SizeInfo("1280x720 HD (720P)",new System.Drawing.Size(1280,720)),
            new SizeInfo("854x480 SD (480P)", new System.Drawing.Size(854, 480)),
            new SizeInfo("1024x768",new System.Drawing.Size(1024,768)),
            new SizeInfo("640x480",new System.Drawing.Size(640,480)),
            new SizeInfo("480x360",new System.Drawing.Size(480,360)),
            new SizeInfo("480x270",new System.Drawing.Size(480,270)),
            new SizeInfo("480x240",new System.Drawing.Size(480,240)),
            new SizeInfo("320x240",new System.Drawing.Size(320,240)),
            new SizeInfo("192x144",new System.Drawing.Size(192,144)),
            new SizeInfo("2436x1124 (iPhoneX)",new System.Drawing.Size(2436,1124)),
            new SizeInfo("1920x1080 (iPhone 6/6S/7/8 Plus)",new System.Drawing.Size(1920,1080)),
            new SizeInfo("1334x750 (iPhone 6/6S/7/8)",new System.Drawing.Size(1334,750)),
            new SizeInfo("1136x640 (iPhone 5/5S)",new System.Drawing.Size(1136,640)),
            new SizeInfo("1024x768 (iPad)",new System.Drawing.Size(1024,768))
        };
        /// <summary>
        /// Replaced with a new instance on every KnowSizes read, so a reference taken earlier is
        /// not the current entry.
        /// </summary>
        public static SizeInfo FullScreenInfo;
        public static SizeInfo Empty
        {
            get
            {
                // Each read returns a new instance with empty text and Size.Empty.
                return new SizeInfo("", System.Drawing.Size.Empty);
            }
        }

        public string Desc { get; private set; }

        public System.Drawing.Size Size { get; private set; }
        bool isScreenSize = false;
        public SizeInfo(string desc, System.Drawing.Size size)
        {
            this.Desc = desc;
            this.Size = size;
        }

        public override string ToString()
        {
            return Desc;
        }

        public bool IsScreenSize
        {
            get
            {
                return this.isScreenSize;
            }
            set
            {
                this.isScreenSize = value;
            }
        }

        /// <summary>
        /// Looks up the preset by exact, case-sensitive Desc text. Null, empty or unmatched text
        /// returns false and sets size to Size.Empty. The full-screen entry is not in the preset
        /// list, so its text never matches here.
        /// </summary>
        public static bool GetFromKnownSizes(string sizeText, out System.Drawing.Size size)
        {
            if (!string.IsNullOrEmpty(sizeText))
            {
                SizeInfo x264SizeInfo =
                    knownSizes.FirstOrDefault(si => si.Desc == sizeText);
                if (x264SizeInfo != null)
                {
                    size = x264SizeInfo.Size;
                    return true;
                }
            }

            size = System.Drawing.Size.Empty;
            return false;
        }

        public static SizeInfo[] KnowSizes
        {
            get
            {
                // create when require instead of class load
                System.Drawing.Size screenSize = ScreenHelper.GetAllScreenBounds().Size;
                // The description joins the screen width and height with the localized
                // ScreenRegion text.
                FullScreenInfo = new SizeInfo($@"{screenSize.Width}x{screenSize.Height} ({Localization.Localization.Get("ScreenRegion")})", new System.Drawing.Size(screenSize.Width, screenSize.Height));
                FullScreenInfo.IsScreenSize = true;
                List<SizeInfo> result = new List<SizeInfo>() { FullScreenInfo };
                // Both dimensions must be strictly smaller than the screen. Example: on a
                // 1920x1080 screen, both 1920x1080 presets drop out while 1280x720 and 1024x768
                // stay. The kept presets follow the full-screen entry in list order.
                result.AddRange(knownSizes.Select(item => item).Where(item => item.Size.Width < screenSize.Width && item.Size.Height < screenSize.Height));
                return result.ToArray();
            }
        }
    }
}
