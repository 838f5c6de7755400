using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// Structs handed by value to MediaLib.dll. Field order and types are the native layout, so
    /// reordering or resizing a field shifts everything after it. Times are seconds.
    /// </summary>
    public struct RECTF
    {
        public float left;
        public float top;
        public float right;
        public float bottom;
    }

    public struct MediaHeader
    {
        [MarshalAs(UnmanagedType.LPUTF8Str)]
        public string path;
        public float start;
        public float end;
        public int volume;
        public float fadein;
        public float fadeout;
        public float speed;
        public bool audioenhance;
        public AudioEffectType audioEffect;
        public int externangle;

        /// <summary>
        /// Normal speed at full volume.
        /// </summary>
        public MediaHeader(bool init) : this()
        {
            speed = 1;
            volume = 100;
        }
    }

    public struct ZoomContext
    {
        public float start;
        public float end;
        public RECTF rect;
    }

    public struct MosaicContext
    {
        public int count;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public int[] mod;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public int[] degree;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public float[] alpha;

        public MosaicContext(bool init) : this()
        {
            mod = new int[16];
            degree = new int[16];
            alpha = new float[16];
        }
    }

    public struct VideoContext
    {
        public MediaHeader header;
        /// <summary>
        /// Placement in the frame, 0 to 1 on each axis.
        /// </summary>
        public RECTF rect;
        public RotateFlipType rotateFlip;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public RECTF[] mosaic;
        public MosaicContext mosaicCtx;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public ZoomContext[] zooms;

        /// <summary>
        /// Fills the whole frame, with no mosaic or zoom.
        /// </summary>
        public VideoContext(bool init) : this()
        {
            header = new MediaHeader(true);
            rect = new RECTF { right = 1, bottom = 1 };
            mosaic = new RECTF[16];
            mosaicCtx = new MosaicContext(true);
            zooms = new ZoomContext[16];
        }
    }

    public struct AudioContext
    {
        public MediaHeader header;
        public float offset;
        public int splitindex;
    }

    /// <summary>
    /// path and font point at UTF-8 text made by TimelineBuilder.UTF8Byte2Value.
    /// </summary>
    public struct AssContext
    {
        public IntPtr path;
        public IntPtr font;
        public float offset;
        public float start;
        public float end;
    }

    public struct MediaInfo
    {
        public double Duration;
        public double Position;
        public int Width;
        public int Height;
        public int Paused;
        public int Volume;
    }

    /// <summary>
    /// What a PlayerServer opens next.
    /// </summary>
    public struct PlayContext
    {
        public string filename;
        public int videocount;
        public bool? useOutSizeAndParams;
        public bool pause;
        public float initPos;
        public double offsetBottomSlider;

        public PlayContext(string filename, int videocount, bool? useOutSizeAndParams, bool pause, float initPos, double offsetBottomSlider)
        {
            this.filename = filename;
            this.videocount = videocount;
            this.useOutSizeAndParams = useOutSizeAndParams;
            this.pause = pause;
            this.initPos = initPos;
            this.offsetBottomSlider = offsetBottomSlider;
        }
    }

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate int RenderCallback(IntPtr frame, MediaInfo mi);

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate int CSCallback(IntPtr progress);

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate void LogCallback([MarshalAs(UnmanagedType.LPStr)] string message);

    public struct ChromaKeyContext
    {
        public int color;
        public int darkColor;
        public float _Threshhold;
        public float _BlurSize;
    };

    public struct ColorAdjustContext
    {
        public float hue;
        public float sat;
        public float bright;
        public float cont;
        public float highlights;
        public float shadows;
    };

    /// <summary>
    /// The path is stored inline in a fixed 260-character buffer that includes the terminator,
    /// so longer paths are cut to fit.
    /// </summary>
    public struct LutContext
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        public string lutFilePath;
    }

    public struct ImageEnhanceContext
    {
        public int enable;
        public int threshold;
        public float degree;
    }

    /// <summary>
    /// Nested structs are laid out inline in declaration order, so this must match the native
    /// preview struct field for field.
    /// </summary>
    public struct PreviewContext
    {
        public ImageEnhanceContext imageenhance;
        public ColorAdjustContext coloradjust;
        public LutContext lut;
    }

    /// <summary>
    /// The frame region to clear of a logo, in pixels.
    /// </summary>
    public struct DeLogoContext
    {
        public int x;
        public int y;
        public int width;
        public int height;
    }
}

namespace Zenvitor.Media.Editing.Overlay
{
    /// <summary>
    /// A clip laid over the main video (picture in picture), placed by rect.
    /// </summary>
    public struct SubVideoContext
    {
        public MediaHeader header;
        public RECTF rect;
    }

    /// <summary>
    /// A text layer, drawn from the image in header.path, placed by rect.
    /// </summary>
    public struct TextVideoContext
    {
        public MediaHeader header;
        public RECTF rect;
    }

    /// <summary>
    /// A filter applied between header.start and header.end; type names the native filter.
    /// </summary>
    public struct FilterContext
    {
        public MediaHeader header;
        public int type;
    }
}
