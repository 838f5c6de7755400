using System.Windows.Media;
using HorizontalAlignment = System.Windows.Forms.HorizontalAlignment;

namespace Zenvitor.Media.Editing.Model
{
    /// <summary>
    /// Font, colour, layout and effect settings of subtitle text, as AssCommon writes them to ASS.
    /// Opacities are ASS alpha values, 0 opaque to 255 clear. ArrangementMode 3 places the text
    /// Bottom units above the lower edge.
    /// </summary>
    public class SubtitleDataStyle : NotifyModelBase
    {
        private FontFamily fontFamily = new FontFamily("Arial");
        public FontFamily FontFamily { get => fontFamily; set => Set("FontFamily", ref fontFamily, value); }

        private double fontSize = 48;
        public double FontSize { get => fontSize; set => Set("FontSize", ref fontSize, value); }

        private bool isBold;
        public bool IsBold { get => isBold; set => Set("IsBold", ref isBold, value); }

        private bool isItalic;
        public bool IsItalic { get => isItalic; set => Set("IsItalic", ref isItalic, value); }

        private bool isUnderline;
        public bool IsUnderline { get => isUnderline; set => Set("IsUnderline", ref isUnderline, value); }

        private Brush foreground = Brushes.White;
        public Brush Foreground { get => foreground; set => Set("Foreground", ref foreground, value); }

        private double textOpacity;
        public double TextOpacity { get => textOpacity; set => Set("TextOpacity", ref textOpacity, value); }

        private double textSpace;
        public double TextSpace { get => textSpace; set => Set("TextSpace", ref textSpace, value); }

        private double lineSpace;
        public double LineSpace { get => lineSpace; set => Set("LineSpace", ref lineSpace, value); }

        private double angle;
        public double Angle { get => angle; set => Set("Angle", ref angle, value); }

        private double scaleX = 1;
        public double ScaleX { get => scaleX; set => Set("ScaleX", ref scaleX, value); }

        private double scaleY = 1;
        public double ScaleY { get => scaleY; set => Set("ScaleY", ref scaleY, value); }

        private HorizontalAlignment alignment = HorizontalAlignment.Center;
        public HorizontalAlignment Alignment { get => alignment; set => Set("Alignment", ref alignment, value); }

        private int arrangementMode = 3;
        public int ArrangementMode { get => arrangementMode; set => Set("ArrangementMode", ref arrangementMode, value); }

        private double bottom = 20;
        public double Bottom { get => bottom; set => Set("Bottom", ref bottom, value); }

        public StrokeDataStyle StrokeDataStyle { get; set; } = new StrokeDataStyle();

        public StrokeDataStyle SecondStrokeDataStyle { get; set; } = new StrokeDataStyle();

        public ShadowDataStyle ShadowDataStyle { get; set; } = new ShadowDataStyle();

        public BackgroundDataStyle BackgroundDataStyle { get; set; } = new BackgroundDataStyle();
    }
}
