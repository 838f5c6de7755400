/*
 * Settings for DrawRoundRectangle: the rectangle and corner radii, plus for each layer a switch
 * and its brush, pen or colors. The constructor sets both scales to 1.
 */
using System.Drawing;
using Zenvitor.CustomTypes;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    public class RoundRectangleArgs
    {
        public RoundRectangleArgs()
        {
            ScaleX = ScaleY = 1;
        }

        public RectangleF Rectangle { get; set; }
        public ArcRadiusF CornerRadius { get; set; }
        /// <summary>
        /// Multiplies corner radii only for the shadow's outer edge; non-positive values act as 1.
        /// </summary>
        public float RadiusFactor { get; set; }

        public bool DrawBackground { get; set; }
        public Brush BackgroundBrush { get; set; }

        public bool DrawShadow { get; set; }
        public Color ShadowColorInner { get; set; }
        public Color ShadowColorOuter { get; set; }
        public float ShadowWidth { get; set; }

        public bool DrawBorder { get; set; }
        public Pen BorderPen { get; set; }

        public bool DrawInnerBorder { get; set; }
        public Pen InnerBorderPen { get; set; }

        public float ScaleX { get; set; }
        public float ScaleY { get; set; }
    }
}
