/*
 * Describes an output video size as a display label plus pixel dimensions, backed by a fixed table
 * of common video and device resolutions. KnowSizes builds the list to offer. It starts with a
 * newly made full-screen entry sized from the union of all screens, followed by the table entries
 * smaller in both dimensions. GetFromKnownSizes maps a label back to its size.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal class SizeInfo
    {
        /// <summary>
        /// Replaced with a new object on every read of KnowSizes, and null until the first read.
        /// </summary>
        public static SizeInfo FullScreenInfo;
        /// <summary>
        /// Returns a new instance on every call, with an empty label and Size.Empty.
        /// </summary>
        public static SizeInfo Empty
        {
            get
            {
                return new SizeInfo("", System.Drawing.Size.Empty);
            }
        }
        public string Desc { get; private set; }
        public System.Drawing.Size Size { get; private set; }
        public SizeInfo(string desc, System.Drawing.Size size)
        {
            this.Desc = desc;
            this.Size = size;
        }

        public override string ToString()
        {
            return Desc;
        }

        /// <summary>
        /// Set to true only on the full-screen entry that KnowSizes builds.
        /// </summary>
        private bool isScreenSize = false;
        public  bool IsScreenSize
        {
            get { return isScreenSize; } 
            set { isScreenSize = value; }
        }
        
        /// <summary>
        /// Some sizes appear twice under different labels, 1920x1080 and 1024x768 for example, so
        /// lookups go by label rather than by size.
        /// </summary>
        private static List<SizeInfo> knownSizes = new List<SizeInfo>(){
            new SizeInfo("1920x1080 HD (1080P)", new System.Drawing.Size(1920,1080)),
            new SizeInfo("1280x720 HD (720P)", new System.Drawing.Size(1280,720)),
            new SizeInfo("854x480 SD (480P)", new System.Drawing.Size(854,480)),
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
        /// Exact, case-sensitive label match against the fixed table only; the full-screen entry is
        /// not searched. "1280x720 HD (720P)" returns true with 1280x720. Null, empty or unknown
        /// text returns false with Size.Empty.
        /// </summary>
        public static bool GetFromKnownSizes(string sizeText, out System.Drawing.Size size)
        {
            if (!string.IsNullOrEmpty(sizeText))
            {
                SizeInfo findedSize = knownSizes.FirstOrDefault(si => si.Desc == sizeText);
                if (findedSize != null)
                {
                    size = findedSize.Size;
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
                System.Drawing.Size screenSize = ScreenHelper.GetAllScreenBounds().Size;

                FullScreenInfo = new SizeInfo(string.Format("{0}x{1} ({2})",
                    screenSize.Width, screenSize.Height,
                    Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("ScreenRegion")),
                new System.Drawing.Size(screenSize.Width, screenSize.Height));

                FullScreenInfo.IsScreenSize = true;

                List<SizeInfo> list = new List<SizeInfo>() { FullScreenInfo };
                // The comparison is strict. On a 1920x1080 screen both 1920x1080 entries are
                // dropped because their width is not smaller, while 1334x750 is kept.
                list.AddRange(knownSizes.Select(item => item).
                    Where(item => item.Size.Width < screenSize.Width && item.Size.Height < screenSize.Height));

                return list.ToArray();

            }
        }
    }
}
