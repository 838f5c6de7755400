using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Model
{
    /// <summary>
    /// Colours of a subtitle style: a shadow with an outline, an opaque box, or an outline alone.
    /// The Params* values are the ASS BorderStyle, Outline and Shadow fields they give.
    /// </summary>
    public class SubtitleStyleColors
    {
        public static readonly SubtitleStyleColors Empty = new SubtitleStyleColors();

        public Color TextShadowColor { get; set; }

        public Color TextBackColor { get; set; }

        public Color TextBorderColor { get; set; }

        public bool IsEmpty => TextShadowColor.IsEmpty && TextBackColor.IsEmpty && TextBorderColor.IsEmpty;

        public string ParamsBorderStyle => IsEmpty ? null : TextBackColor.IsEmpty ? "1" : "3";

        public string ParamsOutLine => IsEmpty ? null : TextBackColor.IsEmpty ? "2" : "4";

        public string ParamsShadow => IsEmpty ? null : TextShadowColor.IsEmpty ? "0" : "2";
    }

    /// <summary>
    /// An image or text laid over the video. Rectangle holds fractions of the frame that
    /// ReferenceSize describes; Transparency runs 0 (opaque) to 100. An image watermark keeps
    /// its file path in Text.
    /// </summary>
    [Serializable]
    public class Watermark : BindableBase
    {
        public enum WatermarkType
        {
            Image,
            Text
        }

        private bool _enabled = true;
        private string _text;
        private Font _textFont = new Font(FontFamily.GenericSansSerif, 24f);
        private Color _textColor = Color.White;
        private int _transparency;
        private RectangleF _rectangle = new RectangleF(0.05f, 0.05f, 0.3f, 0.15f);
        private Size _referenceSize;
        [NonSerialized] private Image _image;
        [NonSerialized] private ImageAttributes _imageAttributes;

        public WatermarkType Type { get; set; }

        public bool Enabled
        {
            get { return _enabled; }
            set { SetProperty(ref _enabled, value, () => Enabled); }
        }

        public string Text
        {
            get { return _text; }
            set
            {
                if (SetProperty(ref _text, value, () => Text) && Type == WatermarkType.Image)
                    _image = null;
            }
        }

        public Font TextFont
        {
            get { return _textFont; }
            set { SetProperty(ref _textFont, value, () => TextFont); }
        }

        public Color TextColor
        {
            get { return _textColor; }
            set { SetProperty(ref _textColor, value, () => TextColor); }
        }

        public int Transparency
        {
            get { return _transparency; }
            set
            {
                if (SetProperty(ref _transparency, value, () => Transparency))
                    SetImageAttributes();
            }
        }

        public RectangleF Rectangle
        {
            get { return _rectangle; }
            set { SetProperty(ref _rectangle, value, () => Rectangle); }
        }

        public Size ReferenceSize
        {
            get { return _referenceSize; }
            set { SetProperty(ref _referenceSize, value, () => ReferenceSize); }
        }

        public bool IsSetRectangle { get; set; }

        /// <summary>
        /// The image file named by Text, loaded on first use.
        /// </summary>
        public Image Image
        {
            get
            {
                if (_image == null && Type == WatermarkType.Image && File.Exists(Text))
                {
                    try
                    {
                        using (var image = Image.FromFile(Text))
                            _image = new Bitmap(image);
                    }
                    catch
                    {
                        // not an image
                    }
                }
                return _image;
            }
        }

        public ImageAttributes ImageAttributes
        {
            get
            {
                if (_imageAttributes == null) SetImageAttributes();
                return _imageAttributes;
            }
        }

        /// <summary>
        /// Builds the alpha matrix from Transparency, e.g. 40 draws the image at 60% opacity.
        /// </summary>
        public void SetImageAttributes()
        {
            var attributes = new ImageAttributes();
            attributes.SetColorMatrix(new ColorMatrix { Matrix33 = 1f - Transparency / 100f });
            _imageAttributes = attributes;
        }
    }

    /// <summary>
    /// Settings of the host application that the converter reads.
    /// </summary>
    public class ApplicationSettings
    {
    }

    /// <summary>
    /// Size estimate of an output file: bitrates in kbps, Duration in seconds, sizes in MB.
    /// </summary>
    public class OutputMediaFileInfo
    {
        public int Width { get; set; }

        public int Height { get; set; }

        public double Framerate { get; set; }

        public double Duration { get; set; }

        public int Video_bitrate { get; set; }

        public int Audio_bitrate { get; set; }

        public string VCodec_name { get; set; }

        public string ACodec_name { get; set; }

        /// <summary>
        /// Megabytes at the current bitrates; setting it recomputes the video bitrate, keeping the
        /// audio bitrate (e.g. 60 s with 128 kbps audio at 10 MB gives 1237 kbps video).
        /// </summary>
        public double OutputSize
        {
            get { return (Video_bitrate + Audio_bitrate) * Duration / 8d / 1024d; }
            set
            {
                if (Duration <= 0) return;
                var total = value * 1024d * 8d / Duration;
                Video_bitrate = Width > 0 && Height > 0 ? Math.Max(1, Convert.ToInt32(total - Audio_bitrate)) : 0;
                if (Video_bitrate == 0) Audio_bitrate = Math.Max(1, Convert.ToInt32(total));
            }
        }

        /// <summary>
        /// The size at 0.02 bits per pixel of video (or 32 kbps for audio alone).
        /// </summary>
        public double MinVideoOutputSize => SizeAt(0.02, 32);

        /// <summary>
        /// The size at 0.5 bits per pixel of video (or 320 kbps for audio alone).
        /// </summary>
        public double MaxVideoOutputSize => SizeAt(0.5, 320);

        private double SizeAt(double bitsPerPixel, int audioKbps)
        {
            var videoKbps = Width * Height * Math.Max(Framerate, 1) * bitsPerPixel / 1000d;
            return (Width > 0 && Height > 0 ? videoKbps + Audio_bitrate : audioKbps) * Duration / 8d / 1024d;
        }
    }
}
